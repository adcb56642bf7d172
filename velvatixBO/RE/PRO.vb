Imports System.Text
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace RE
#Region " PRO (editable root object) "

''' <summary>
''' PRO (editable root object).
''' </summary>
<Serializable()> _
Partial Public Class PRO
    Inherits BusinessBase(Of PRO)
    Implements IDocLink, IGenPartObject, IComparable, ICloneNew

    ''' <summary>
    ''' Child features. The Features property creates this list on first read, and DataPortal_Fetch
    ''' replaces it with the loaded list. ToXElement, IsDirty, EditFeatures and DataPortal_Insert
    ''' all go through the property rather than this field, so they get an empty list instead of
    ''' Nothing when no feature was ever loaded or added.
    ''' </summary>
    Private _features As PRFs
    ''' <summary>
    ''' Cached image list behind the Images property. It is not exported by ToXElement, not counted
    ''' by IsDirty and not written by DataPortal_Insert, so images are read-only from this object's
    ''' point of view.
    ''' </summary>
    Private _pris As PRIInfoList
    ''' <summary>
    ''' Child rooms, created lazily by Rooms and replaced by DataPortal_Fetch. ClonePRO marks every
    ''' room in this list as new so the clone inserts its own copies under its new id.
    ''' </summary>
    Private _rooms As PRRs
    ''' <summary>
    ''' Child events, created lazily by Events and replaced by DataPortal_Fetch. ClonePRO empties
    ''' this list, so a cloned property starts with no events.
    ''' </summary>
    Private _events As PREs
    Private _DTB As String
    ''' <summary>
    ''' Second scope key, used next to _DTB in the fetch filter, the insert parameters and the
    ''' delete batch, and exposed by SITE(). The duplicate-key check in ExistsCommand does not
    ''' filter on it.
    ''' </summary>
    Private _SITE As String
    ''' <summary>
    ''' Has no column of its own. It is stored in the last five characters of the STATUS column,
    ''' split out in DataPortal_Fetch and packed back in AddInsertParameters.
    ''' </summary>
    Private _dag As String
    ''' <summary>
    ''' Primary key of the property. Within this class it is assigned only in DataPortal_Create,
    ''' DataPortal_Fetch and ClonePRO, and callers read it through the read-only PropertyId.
    ''' </summary>
    Private _propertyId As String
    Private _caption As String
    Private _market As String
    Private _propType As String
    Private _propLocation As String
    Private _isPromote As String
    Private _priceType As String
    ''' <summary>
    ''' The five prices are SmartFloat values. Their setters store whatever text is given in Text,
    ''' their getters return Float formatted to two decimals, and DBValue is what
    ''' AddInsertParameters sends to the database.
    ''' </summary>
    Private _price As velvatix.Helper.SmartFloat
    Private _price1 As velvatix.Helper.SmartFloat
    Private _price2 As velvatix.Helper.SmartFloat
    Private _price3 As velvatix.Helper.SmartFloat
    Private _price4 As velvatix.Helper.SmartFloat
    Private _age As String
    Private _status As String
    ''' <summary>
    ''' Agreement dates kept as SmartDate. The public properties expose Text, while ToXElement and
    ''' AddInsertParameters use DBValue, so the XML and the database see the same form and the UI
    ''' sees the text form.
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
    ''' <summary>
    ''' Plot and floor areas follow the same SmartFloat pattern as the prices. The unit fields
    ''' beside them are plain strings and are sent to the database untrimmed, unlike most other text
    ''' fields.
    ''' </summary>
    Private _plotArea As velvatix.Helper.SmartFloat
    Private _plotAreaUnit As String
    Private _plotAreaText As String
    Private _floorArea As velvatix.Helper.SmartFloat
    Private _floorAreaUnit As String
    Private _floorAreaText As String
    ''' <summary>
    ''' The counts are plain integers, so their setters have no Nothing handling. NewPRO(XElement)
    ''' assigns attribute text to them, which VB converts to Integer on assignment.
    ''' </summary>
    Private _floors As Integer
    Private _bathrooms As Integer
    Private _bedrooms As Integer
    Private _livingArea As Integer
    Private _garages As Integer
    ''' <summary>
    ''' Target closing date as a SmartDate, exported and saved through DBValue like the other dates.
    ''' </summary>
    Private _targetClosingDate As velvatix.Helper.SmartDate
    Private _closedBy As String
    Private _contrNo As String
    Private _contrDate As velvatix.Helper.SmartDate
    ''' <summary>
    ''' Contract money values. SellingPrice is exported to XML as a raw float, while FeesAmt,
    ''' VatRate and Discount are exported through their formatted getters.
    ''' </summary>
    Private _sellingPrice As velvatix.Helper.SmartFloat
    Private _feesAmt As velvatix.Helper.SmartFloat
    Private _vatRate As velvatix.Helper.SmartFloat
    Private _discount As velvatix.Helper.SmartFloat
    ''' <summary>
    ''' Ten AnalP text slots. AddBusinessRules has no fixed lookup for any of them, so they get only
    ''' the schema-driven rules: required, regex and CATMAP live-code checks.
    ''' </summary>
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
    ''' <summary>
    ''' Ten ExtDesc text slots, each trimmed on load and on save and round-tripped through XML under
    ''' attribute names matching the property names.
    ''' </summary>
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
    ''' <summary>
    ''' Loaded from the UPDATED column and exposed read-only. AddInsertParameters stamps the column
    ''' with today's date rather than sending this value, so the object's copy changes only on the
    ''' next fetch.
    ''' </summary>
    Private _updated As velvatix.Helper.SmartDate
    Private _updatedBy As String
    Friend _locked As String
    Private _img As Byte()

    ''' <summary>
    ''' Copies the contract's id, date, client and employee onto its property and saves it. Any
    ''' failure is only logged, so the caller is not told. This includes the NOTDIRTY exception from
    ''' Save when the property already holds the same values.
    ''' </summary>
    Public Shared Sub UpdateContractInfo(pCTR As CTR)
        ' The fetch, each setter's permission check, validation and the save all run inside this
        ' one Try, so a failure in any of them ends in the log and the database keeps the
        ' property's previous values.
        Try
            ' A fresh copy is fetched by the contract's property id rather than using any instance
            ' the caller may already hold, so that instance does not see these changes.
            Dim aPRO = GetPRO(pCTR.PropertyId)
            With aPRO
                ' The setters compare before changing, so values identical to the stored ones
                ' leave the object unchanged and lead to the NOTDIRTY case in Save.
                .ContrNo = pCTR.ContractId
                .ContrDate = pCTR.ContrDate
                .Purchaser = pCTR.ClientId
                .ClosedBy = pCTR.EmplId
                ' Save returns the saved object, but that result is discarded here. Any other
                ' in-memory copy of this property still holds the old contract values.
                .Save()
            End With
        Catch ex As Exception
            ' The exception goes only to TextLogger. Nothing is rethrown and no result is
            ' returned, so callers cannot tell a saved update from a failed one.
            TextLogger.Log(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one property, with its features, rooms and events, from a PRO element. It goes
    ''' through ImportPRO, so existing ids are not rejected. Attributes absent from the element
    ''' arrive as Nothing, and the string setters store them as empty.
    ''' </summary>
    Private Shared Function NewPRO(pXElement As XElement) As PRO
        ' A missing PropertyId attribute becomes an empty id. DataPortal_Create has already run
        ' the rules by the time the attributes below are assigned, and each setter re-checks the
        ' rules for its own field as it changes.
        Dim aPRO = ImportPRO(StrUtilities.Nz(pXElement.@PropertyId, String.Empty))
        With aPRO
            ' Every string attribute goes through its public setter, so CanWriteProperty checks
            ' apply during import, and a user without write access to a field stops the whole
            ' import.
            .Caption = pXElement.@Caption
            .Age = pXElement.@Age
            ' Dates arrive as the DBValue text that ToXElement wrote and are stored through the
            ' setters into SmartDate.Text.
            .AgExprDate = pXElement.@AgExprDate
            .AgRecvDate = pXElement.@AgRecvDate
            ' Integer properties get the attribute string through VB's implicit conversion. A
            ' missing attribute gives 0, while text that is not a number throws, which NewPROs
            ' turns into a failure for the whole file.
            .Bathrooms = pXElement.@Bathrooms
            .Bedrooms = pXElement.@Bedrooms
            .Branch = pXElement.@Branch
            .Built = pXElement.@Built
            .ContrDate = pXElement.@ContrDate
            .ContrNo = pXElement.@ContrNo
            .CountryState = pXElement.@CountryState
            .Descriptn = pXElement.@Descriptn
            ' Discount is read back through the setter from the two-decimal string that ToXElement
            ' produced from the getter.
            .Discount = pXElement.@Discount
            .AnalP0 = pXElement.@AnalP0
            .AnalP1 = pXElement.@AnalP1
            .AnalP2 = pXElement.@AnalP2
            .AnalP3 = pXElement.@AnalP3
            .AnalP4 = pXElement.@AnalP4
            .AnalP5 = pXElement.@AnalP5
            .AnalP6 = pXElement.@AnalP6
            .AnalP7 = pXElement.@AnalP7
            .AnalP8 = pXElement.@AnalP8
            .AnalP9 = pXElement.@AnalP9
            .ExtDesc01 = pXElement.@ExtDesc01
            .ExtDesc02 = pXElement.@ExtDesc02
            .ExtDesc03 = pXElement.@ExtDesc03
            .ExtDesc04 = pXElement.@ExtDesc04
            .ExtDesc05 = pXElement.@ExtDesc05
            .ExtDesc06 = pXElement.@ExtDesc06
            .ExtDesc07 = pXElement.@ExtDesc07
            .ExtDesc08 = pXElement.@ExtDesc08
            .ExtDesc09 = pXElement.@ExtDesc09
            .ExtDesc10 = pXElement.@ExtDesc10
            ' FloorArea and the other raw floats come back as the text of the float that
            ' ToXElement wrote, stored through the string setter into SmartFloat.Text.
            .FloorArea = pXElement.@FloorArea
            .FloorAreaText = pXElement.@FloorAreaText
            .FeesAmt = pXElement.@FeesAmt
            .Floors = pXElement.@Floors
            .Garages = pXElement.@Garages
            .LivingArea = pXElement.@LivingArea
            .Market = pXElement.@Market
            .Negotiator = pXElement.@Negotiator
            .Notes = pXElement.@Notes
            .OLegalRep = pXElement.@OLegalRep
            .Owner = pXElement.@Owner
            .PLegalRep = pXElement.@PLegalRep
            .PlotArea = pXElement.@PlotArea
            .PlotAreaText = pXElement.@PlotAreaText
            ' The five prices are restored from the raw float text written by ToXElement, not from
            ' the two-decimal getter form.
            .Price = pXElement.@Price
            .Price1 = pXElement.@Price1
            .Price2 = pXElement.@Price2
            .Price3 = pXElement.@Price3
            .Price4 = pXElement.@Price4
            .PriceType = pXElement.@PriceType
            .PropLocation = pXElement.@PropLocation
            .PropType = pXElement.@PropType
            .Purchaser = pXElement.@Purchaser
            .SaleMethod = pXElement.@SaleMethod
            .SellingPrice = pXElement.@SellingPrice
            .ShortDesc = pXElement.@ShortDesc
            ' Only Status is read here. Dag is neither exported nor imported, so an imported
            ' property keeps the Dag that DataPortal_Create left.
            .Status = pXElement.@Status
            .Street = pXElement.@Street
            .TargetClosingDate = pXElement.@TargetClosingDate
            .TownCity = pXElement.@TownCity
            .VatRate = pXElement.@VatRate
            .ZipPostcode = pXElement.@ZipPostcode
            ' The image travels as Base64 text. Text that is not valid Base64 makes
            ' Convert.FromBase64String throw a FormatException, which aborts the import like any
            ' other failure.
            Dim sImg = pXElement.@Img
            If Not String.IsNullOrEmpty(sImg) Then
                ' Assigning the field directly skips the Img setter, so no PropertyHasChanged call
                ' is made for the image.
                ._img = Convert.FromBase64String(sImg)
            Else
                ' An empty or missing Img attribute clears the image, which AddInsertParameters
                ' later sends as SqlBinary.Null.
                ._img = Nothing
            End If
            ' Descendants finds PRF elements at any depth, so the Features, Rooms and Events
            ' wrapper elements written by ToXElement are looked through.
            Dim childElements = From element In pXElement.Descendants("PRF") Select element
            For Each child As XElement In childElements
                ' A missing FeatureId becomes an empty id. NewPRF receives only the id, and the
                ' description and type are then set from the element's own attributes.
                Dim x = PRF.NewPRF(StrUtilities.Nz(child.@FeatureId, String.Empty))
                With x
                    .Descriptn = child.@Descriptn
                    .FeatureType = child.@FeatureType
                    ' The feature's property id is copied straight from its own attribute. It is
                    ' not taken from the parent element.
                    ._propertyId = child.@PropertyId
                End With
                ' The first Add reads the Features property, which creates the empty list with
                ' this property as parent before the feature is added.
                .Features.Add(x)
            Next
            ' Rooms are collected the same way as features, from PRR elements at any depth under
            ' the PRO element.
            childElements = From element In pXElement.Descendants("PRR") Select element
            For Each child As XElement In childElements
                ' NewPRR is given the room element's own PropertyId attribute, not the id of the
                ' PRO element that contains it.
                Dim x = PRR.NewPRR(StrUtilities.Nz(child.@PropertyId, String.Empty))
                With x
                    .Comments = child.@Comments
                    .Dimensions = child.@Dimensions
                    ' A room with no Floor attribute gets floor 0.
                    .Floor = CInt(StrUtilities.Nz(child.@Floor, 0))
                    ' RoomNo also falls back to 0 through Nz, but unlike Floor it has no CInt, so
                    ' the RoomNo property's own type decides the conversion.
                    .RoomNo = StrUtilities.Nz(child.@RoomNo, 0)
                    .RoomType = child.@RoomType
                End With
                ' Reading Rooms here creates the room list on the first room, as Features does
                ' above.
                .Rooms.Add(x)
            Next
            ' Events come from PRE elements at any depth. Each event's property id also comes from
            ' its own attribute.
            childElements = From element In pXElement.Descendants("PRE") Select element
            For Each child As XElement In childElements
                ' A missing PropertyId on the event element gives NewPRE an empty id.
                Dim x = PRE.NewPRE(StrUtilities.Nz(child.@PropertyId, String.Empty))
                With x
                    .EventType = child.@EventType
                    .Subject = child.@Subject
                    ' A missing EventNo becomes 0 through Nz.
                    .EventNo = StrUtilities.Nz(child.@EventNo, 0)
                    ' Start and end dates are assigned as attribute text. Missing ones arrive as
                    ' Nothing and are left to the PRE setters.
                    .StartDate = child.@StartDate
                    .EndDate = child.@EndDate
                    .Agent = child.@Agent
                    .Customer = child.@Customer
                    .Offer = child.@Offer
                    .OfferAccepted = child.@OfferAccepted
                    .Customer = child.@Customer
                    .ClosingType = child.@ClosingType
                    .Notes = child.@Notes
                    .Conditions = child.@Conditions
                End With
                ' Reading Events here creates the event list on the first event.
                .Events.Add(x)
            Next
        End With
        ' The returned object is new and unsaved. Nothing in the import writes it to the database;
        ' the caller has to Save it.
        Return aPRO
    End Function

    ''' <summary>
    ''' A Nothing document gives an empty list. Any PRO element that fails to build stops the whole
    ''' import, and the properties built before it are not returned.
    ''' </summary>
    Friend Shared Function NewPROs(pXDoc As XDocument) As List(Of PRO)
        ' Properties are added in document order, one for each PRO element found.
        Dim res = New List(Of PRO)()
        ' A Nothing document is not an error here. The file-name overload always passes a loaded
        ' document.
        If pXDoc Is Nothing Then Return res
        ' Descendants searches at any depth, so the PRO elements may sit under any root or wrapper
        ' element.
        Dim pElements As IEnumerable(Of XElement) = From element In pXDoc.Descendants("PRO") Select element
        For Each el In pElements
            Try
                ' Each element is built on its own. The first exception leaves the method through
                ' the Throw below, so the list built so far is discarded.
                Dim co = NewPRO(el)
                ' The Nothing check only filters the list. ImportPRO returns whatever
                ' DataPortal.Create gives back.
                If Not co Is Nothing Then res.Add(co)
            Catch ex As Exception
                ' Only the inner exception's message is carried into the new exception.
                Throw New Exception("Import property " & el.@Code & " failed. " & ex.Message)
            End Try
        Next
        Return res
    End Function

    ''' <summary>
    ''' The name and existence checks come before XDocument.Load.
    ''' </summary>
    Public Shared Function NewPROs(IFileName As String) As List(Of PRO)
        ' An empty or Nothing name is reported through BusinessRuleStop before the file system is
        ' consulted.
        If String.IsNullOrEmpty(IFileName) Then
            ExceptionThower.BusinessRuleStop("File name is empty")
        End If
        ' Existence is checked with My.Computer.FileSystem.FileExists before any parsing starts.
        If Not My.Computer.FileSystem.FileExists(IFileName) Then
            ExceptionThower.BusinessRuleStop("File Not Found")
        End If
        ' XDocument.Load throws on XML that is not well formed, before any property is built.
        Dim thedoc As XDocument = XDocument.Load(IFileName)
        ' Parsing of the properties is left to the document overload, so both entry points share
        ' the same element rules.
        Return NewPROs(thedoc)
    End Function

    ''' <summary>
    ''' Prices, plot area, floor area and selling price are written as raw floats. FeesAmt, VatRate
    ''' and Discount go through their properties as 2-decimal strings, and dates as DBValue. The
    ''' import reads the same attribute names, so a field added here needs a matching line in
    ''' NewPRO(XElement).
    ''' </summary>
    Public Function ToXElement() As XElement

        ' An embedded attribute expression that yields Nothing leaves that attribute out, and the
        ' import then reads it back as Nothing. Dag, LongLat, IsPromote, PlotAreaUnit,
        ' FloorAreaUnit and ClosedBy are neither written here nor read by NewPRO(XElement), so
        ' they do not survive an export followed by an import.
        Dim res As XElement = <PRO PropertyId=<%= Me.PropertyId %>
                                  Age=<%= Me.Age %>
                                  AgExprDate=<%= _agExprDate.DBValue %>
                                  AgRecvDate=<%= _agRecvDate.DBValue %>
                                  Bathrooms=<%= Me.Bathrooms %>
                                  Bedrooms=<%= Me.Bedrooms %>
                                  Branch=<%= Me.Branch %>
                                  Built=<%= Me.Built %>
                                  ContrDate=<%= _contrDate.DBValue %>
                                  ContrNo=<%= Me.ContrNo %>
                                  CountryState=<%= Me.CountryState %>
                                  Descriptn=<%= Me.Descriptn %>
                                  Caption=<%= Me.Caption %>
                                  Discount=<%= Me.Discount %>
                                  AnalP0=<%= Me.AnalP0 %>
                                  AnalP1=<%= Me.AnalP1 %>
                                  AnalP2=<%= Me.AnalP2 %>
                                  AnalP3=<%= Me.AnalP3 %>
                                  AnalP4=<%= Me.AnalP4 %>
                                  AnalP5=<%= Me.AnalP5 %>
                                  AnalP6=<%= Me.AnalP6 %>
                                  AnalP7=<%= Me.AnalP7 %>
                                  AnalP8=<%= Me.AnalP8 %>
                                  AnalP9=<%= Me.AnalP9 %>
                                  ExtDesc01=<%= Me.ExtDesc01 %>
                                  ExtDesc02=<%= Me.ExtDesc02 %>
                                  ExtDesc03=<%= Me.ExtDesc03 %>
                                  ExtDesc04=<%= Me.ExtDesc04 %>
                                  ExtDesc05=<%= Me.ExtDesc05 %>
                                  ExtDesc06=<%= Me.ExtDesc06 %>
                                  ExtDesc07=<%= Me.ExtDesc07 %>
                                  ExtDesc08=<%= Me.ExtDesc08 %>
                                  ExtDesc09=<%= Me.ExtDesc09 %>
                                  ExtDesc10=<%= Me.ExtDesc10 %>
                                  FloorArea=<%= _floorArea.Float %>
                                  FloorAreaText=<%= Me.FloorAreaText %>
                                  FeesAmt=<%= Me.FeesAmt %>
                                  Floors=<%= Me.Floors %>
                                  Garages=<%= Me.Garages %>
                                  LivingArea=<%= Me.LivingArea %>
                                  Market=<%= Me.Market %>
                                  Negotiator=<%= Me.Negotiator %>
                                  Notes=<%= Me.Notes %>
                                  OLegalRep=<%= Me.OLegalRep %>
                                  Owner=<%= Me.Owner %>
                                  PLegalRep=<%= Me.PLegalRep %>
                                  PlotArea=<%= _plotArea.Float %>
                                  PlotAreaText=<%= Me.PlotAreaText %>
                                  Price=<%= _price.Float %>
                                  Price1=<%= _price1.Float %>
                                  Price2=<%= _price2.Float %>
                                  Price3=<%= _price3.Float %>
                                  Price4=<%= _price4.Float %>
                                  PriceType=<%= Me.PriceType %>
                                  PropLocation=<%= Me.PropLocation %>
                                  PropType=<%= Me.PropType %>
                                  Purchaser=<%= Me.Purchaser %>
                                  SaleMethod=<%= Me.SaleMethod %>
                                  SellingPrice=<%= _sellingPrice.Float %>
                                  ShortDesc=<%= Me.ShortDesc %>
                                  Status=<%= Me.Status %>
                                  Street=<%= Me.Street %>
                                  TargetClosingDate=<%= _targetClosingDate.DBValue %>
                                  TownCity=<%= Me.TownCity %>
                                  VatRate=<%= Me.VatRate %>
                                  ZipPostcode=<%= Me.ZipPostcode %>
                                  Img=<%= If(Me.Img Is Nothing, String.Empty, Convert.ToBase64String(Me.Img)) %>
                                  >
                                  <Features><%= From ft In Me.Features Select ft.ToXMLRow() %></Features>
                                  <Rooms><%= From rm In Me.Rooms Select rm.ToXMLRow() %></Rooms>
                                  <Events><%= From ev In Me.Events Select ev.ToXMLRow() %></Events>
                              </PRO>
        ' The element carries the property's attributes and its features, rooms and events
        ' wrappers; images are not included.
        Return res
    End Function

    ''' <summary>
    ''' Returns report ds for current object id
    ''' </summary>
    ''' <returns>list of datasets</returns>
    Public Function GetMyReportDataset() As List(Of DataTable)
        ' Wrapping the id in a one-item array gives the same five tables as GetReportDataset, each
        ' filtered to this property. A Nothing id becomes '' in the list, so only rows with an
        ' empty PROPERTY_ID match.
        Return GetReportDataset({_propertyId})
    End Function

    ''' <summary>
    ''' Retruns a list of datasets for each property id in id list
    ''' </summary>
    ''' <param name="pPropertyIds">sequence of property ids</param>
    ''' <returns>List of datatables</returns>
    Public Shared Function GetReportDataset(pPropertyIds As IEnumerable(Of String)) As List(Of DataTable)

        ' Builds the quoted list for the IN clauses, sorted, with single quotes doubled and
        ' Nothing ids sent as ''. For example, {"P1", "O'K"} gives 'O''K','P1'.
        Dim cForList As String = String _
            .Join(",", (From id As String In pPropertyIds Order By id Select (String.Format("'{0}'", If(id, String.Empty).Replace("'", "''")))).ToArray)
        ' With no ids the join gives an empty string, and IN () is not valid SQL. IN (NULL) is
        ' valid and matches no row, so every table comes back empty instead. pPropertyIds is
        ' enumerated twice, by the join and by Count.
        If pPropertyIds.Count = 0 Then cForList = "NULL"

        ' Tables are appended in a fixed order, so callers can index the list by position or find
        ' a table by its TableName.
        Dim res = New List(Of DataTable)()
        Dim sql = String.Empty
        ' All five queries are limited to the current business-entity code and site from the
        ' context.
        Dim Dtb = Context.velvatixContext.CurrentBECode
        ' The site, together with Dtb, is written between quotes into every WHERE clause below,
        ' next to the quoted id list.
        Dim Site = Context.velvatixContext.MySite()
        ' The single DataTable variable is reused: each query's result is named and added to the
        ' list before the next query replaces it.
        Dim theDS As DataTable
        'take pro
        sql = <script>
SELECT * FROM velvatix_REM_PROPERTY WHERE DTB = '<%= Dtb %>' AND SITE='<%= Site %>' AND PROPERTY_ID IN (<%= cForList %>)
                      </script>.Value.Trim()
        ' The SQL reaches Extract as finished text, with Dtb, Site and the quoted ids already
        ' inserted.
        theDS = SecureSQLCommander.Extract(sql, GetType(PRO).ToString, "")
        ' The tables come back in a fixed order, PRO, PRF, PRR, PRE, PRI, each named for its
        ' business type.
        theDS.TableName = "PRO"
        ' Setting TableName after Extract gives each table a fixed name whatever name Extract
        ' returned.
        res.Add(theDS)

        'take features
        sql = <script>
SELECT * FROM velvatix_REM_PROPERTY_FEATURES WHERE DTB = '<%= Dtb %>' AND SITE='<%= Site %>' AND PROPERTY_ID IN (<%= cForList %>)
                      </script>.Value.Trim()
        theDS = SecureSQLCommander.Extract(sql, GetType(PRF).ToString, "")
        theDS.TableName = "PRF"
        ' Feature rows are filtered exactly like the property rows: same Dtb, same Site, same id
        ' list.
        res.Add(theDS)

        'take rooms
        sql = <script>
SELECT r.*, rt.ROOM_TYPE, rt.LOOKUP, rt.DESCRIPTN, rt.IMG
FROM  velvatix_REM_PROPERTY_ROOMS r LEFT OUTER JOIN velvatix_REM_ROOM_TYPE rt ON r.SITE = rt.SITE AND r.ROOM_TYPE = rt.ROOM_TYPE AND r.DTB = rt.DTB
WHERE r.DTB = '<%= Dtb %>' AND r.SITE='<%= Site %>' AND r.PROPERTY_ID IN (<%= cForList %>)
                      </script>.Value.Trim()
        ' The LEFT OUTER JOIN keeps rooms that have no matching room type; their room-type columns
        ' come back NULL. The join matches on SITE, ROOM_TYPE and DTB, so a room type defined only
        ' for another site is not used.
        theDS = SecureSQLCommander.Extract(sql, GetType(PRR).ToString, "")
        theDS.TableName = "PRR"
        res.Add(theDS)

        'take events
        sql = <script>
SELECT * FROM velvatix_REM_PROPERTY_EVENT WHERE DTB = '<%= Dtb %>' AND SITE='<%= Site %>' AND PROPERTY_ID IN (<%= cForList %>)
                      </script>.Value.Trim()
        theDS = SecureSQLCommander.Extract(sql, GetType(PRE).ToString, "")
        theDS.TableName = "PRE"
        ' Event rows for all the requested properties come in one table; callers tell them apart
        ' by PROPERTY_ID.
        res.Add(theDS)

        'take images
        sql = <script>
SELECT * FROM velvatix_REM_PROPERTY_IMAGES WHERE DTB = '<%= Dtb %>' AND SITE='<%= Site %>' AND PROPERTY_ID IN (<%= cForList %>)
                      </script>.Value.Trim()
        theDS = SecureSQLCommander.Extract(sql, GetType(PRI).ToString, "")
        theDS.TableName = "PRI"
        ' PRI is the one table here whose rows DataPortal_Fetch does not load. In this object,
        ' images appear only through the Images property.
        res.Add(theDS)

        ' The list always holds five tables, even when every one is empty.
        Return res

    End Function


    ''' <summary>
    ''' A stored LongLat takes priority over the address. Otherwise street, town, state and postcode
    ''' are appended with spaces turned into "+", each followed by ",+". For example, street "1 High
    ''' St" and town "Leeds" give "...q=1+High+St,+Leeds,+". With no address parts at all, only
    ''' the base URL is returned.
    ''' </summary>
    Public Function MyGoogleMapUrl() As String
        ' Both branches start from this base URL, and the map query is appended as text.
        Dim url As String = "http://maps.google.com/maps?q="
        If Not String.IsNullOrEmpty(_longLat) Then
            ' LongLat is only trimmed. Its inner text, such as "51.5,-0.1", goes into the query
            ' unchanged, and none of the address fields is used.
            url &= _longLat.Trim
        Else
            ' The builder starts with the base URL, so the result holds only that URL when every
            ' address part is empty.
            Dim strBuilder As StringBuilder = New StringBuilder()
            strBuilder.Append(url)

            ' Parts are appended in the order street, town, state, postcode. An empty part is
            ' skipped together with its separator, so no empty ",+" pairs appear.
            If Not String.IsNullOrEmpty(_street) Then strBuilder.Append(_street.Replace(" ", "+") & ",+")

            If Not String.IsNullOrEmpty(_townCity) Then strBuilder.Append(_townCity.Replace(" ", "+") & ",+")

            If Not String.IsNullOrEmpty(_countryState) Then strBuilder.Append(_countryState.Replace(" ", "+") & ",+")

            If Not String.IsNullOrEmpty(_zipPostcode) Then strBuilder.Append(_zipPostcode.Replace(" ", "+") & ",+")

            ' Only spaces were replaced. No other character in the address is encoded.
            url = strBuilder.ToString()
        End If
        Return url
    End Function

    ''' <summary>
    ''' Edits made only to rooms, features or events also make the object dirty, and so savable.
    ''' Reading these properties creates empty child lists when none exist yet.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' OrElse stops at the first dirty source. When the root's own fields changed, the
            ' child properties are not read and no empty lists are created.
            Return (MyBase.IsDirty OrElse Rooms.IsDirty OrElse Features.IsDirty OrElse Events.IsDirty)
        End Get
    End Property

    ''' <summary>
    ''' Before a fetch this returns a new empty list owned by this object. After DataPortal_Fetch it
    ''' returns the list loaded from the database.
    ''' </summary>
    Public ReadOnly Property Features() As PRFs
        Get
            If _features Is Nothing Then
                ' NewPRFs receives Me so the list knows its parent property.
                _features = PRFs.NewPRFs(Me)
            End If
            Return _features
        End Get
    End Property

    ''' <summary>
    ''' MyFeatures, MyInclusions and MyServices return new lists. Items can therefore be removed
    ''' from Features while looping over them.
    ''' </summary>
    Private Sub ClearFeatures(pFeatureType As FeatureType)
        ' A FeatureType outside the three handled values matches no branch and removes nothing.
        Select Case pFeatureType
            Case FeatureType.Feature
                ' MyFeatures is evaluated once when the loop starts, producing the separate list
                ' being iterated.
                For Each ft In MyFeatures
                    Me.Features.Remove(ft)
                Next
            Case FeatureType.Inclusion
                For Each ft In MyInclusions
                    Me.Features.Remove(ft)
                Next
            Case FeatureType.Service
                For Each ft In MyServices
                    Me.Features.Remove(ft)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Replaces every feature of the given type with the given ids. Features of the other two types
    ''' are left as they are. Each description comes from the lookup list matching the type:
    ''' FEATURES, INCLUSIONS or SERVICES.
    ''' </summary>
    Public Sub EditFeatures(pFeatureType As FeatureType, theFeatures As IEnumerable(Of String))
        ' Clearing first means an empty theFeatures removes every feature of that type and adds
        ' none.
        ClearFeatures(pFeatureType)
        ' Example: Features holds F1 (Feature) and I1 (Inclusion); EditFeatures(Feature, {"F2",
        ' "F3"}) removes F1, keeps I1 and adds F2 and F3, leaving I1, F2, F3.
        For Each ftId In theFeatures
            ' Each id produces a new feature. Nothing here checks for repeated ids, so an id given
            ' twice yields two features.
            Dim ft = PRF.NewPRF(ftId)
            ' The type is set before the lookup so the feature matches the filter that MyFeatures,
            ' MyInclusions or MyServices use.
            ft.FeatureType = pFeatureType
            Select Case pFeatureType
                Case FeatureType.Feature
                    ' The description comes from the lookup entry for the id, so it follows the
                    ' lookup table rather than any text the caller has.
                    ft.Descriptn = LOOKUPInfoList.GetLOOKUPInfo("FEATURES", ftId).Descriptn
                Case FeatureType.Inclusion
                    ft.Descriptn = LOOKUPInfoList.GetLOOKUPInfo("INCLUSIONS", ftId).Descriptn
                Case FeatureType.Service
                    ft.Descriptn = LOOKUPInfoList.GetLOOKUPInfo("SERVICES", ftId).Descriptn
            End Select
            ' The new feature is new, so the list becomes dirty, and through the IsDirty override
            ' so does the property.
            Me.Features.Add(ft)
        Next


    End Sub

    Public ReadOnly Property MyFeatures() As List(Of PRF)
        Get
            ' Filters Features by type and copies the matches into a new List on each read.
            ' Changing the returned list does not change Features.
            Return (From f In Features Where f.FeatureType = FeatureType.Feature).ToList()
        End Get
    End Property

    Public ReadOnly Property MyInclusions() As List(Of PRF)
        Get
            ' Same filtering as MyFeatures, for Inclusion features, returned as a new list.
            Return (From f In Features Where f.FeatureType = FeatureType.Inclusion).ToList
        End Get
    End Property

    Public ReadOnly Property MyServices() As List(Of PRF)
        Get
            ' Same filtering as MyFeatures, for Service features, returned as a new list.
            Return (From f In Features Where f.FeatureType = FeatureType.Service).ToList
        End Get
    End Property

    ''' <summary>
    ''' A property without an id always gets the blank list. Otherwise the images are fetched again
    ''' whenever the cached list is missing or empty. Images are not part of IsDirty and are not
    ''' saved by this object.
    ''' </summary>
    Public ReadOnly Property Images() As PRIInfoList
        Get
            ' This is checked on every read, so a property without an id replaces any cached list
            ' with the blank one each time.
            If String.IsNullOrEmpty(_propertyId) Then
                _pris = PRIInfoList.BlankPRIInfoList
            ElseIf _pris Is Nothing OrElse _pris.Count = 0 Then
                ' Example: a property with no stored images gets an empty list, and because a
                ' count of 0 counts as not cached, every later read runs GetImagesByProperty
                ' again.
                _pris = PRIInfoList.GetImagesByProperty(_propertyId)
            End If
            Return _pris
        End Get
    End Property

    Public ReadOnly Property Rooms() As PRRs
        Get
            If _rooms Is Nothing Then
                ' NewPRRs receives Me as the list's parent, as Features does.
                _rooms = PRRs.NewPRRs(Me)
            End If
            Return _rooms
        End Get
    End Property

    Public ReadOnly Property Events() As PREs
        Get
            If _events Is Nothing Then
                ' NewPREs receives Me as the list's parent, as Features does.
                _events = PREs.NewPREs(Me)
            End If
            Return _events
        End Get
    End Property

#Region "IDOcLink"

    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' The format is the transaction type, "#", then the property id.
        Return String.Format("{0}#{1}", Get_TransType, _propertyId)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        ' String.Format is given only the format text, with no arguments, so it returns the Leaf
        ' of the type name as is.
        Return String.Format(Me.GetType.ToString.Leaf())
    End Function

#End Region

    ''' <summary>
    ''' The scope keys stay private fields. These Friend functions let other types in the assembly
    ''' read them without a public property.
    ''' </summary>
    Friend Function DTB() As String
        Return _DTB
    End Function

    ''' <summary>
    ''' Friend read access to the site scope key, paired with DTB.
    ''' </summary>
    Friend Function SITE() As String
        Return _SITE
    End Function


#Region " Properties "

    ''' <summary>
    ''' Dag has no column of its own. DataPortal_Fetch reads back at most five characters for it
    ''' from STATUS.
    ''' </summary>
    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty with True throws when the current user may not write this property,
            ' before any value changes. All setters do this except Img.
            CanWriteProperty("Dag", True)
            ' A Nothing value is stored as an empty string, so absent XML attributes and cleared
            ' fields end up the same.
            If value Is Nothing Then value = String.Empty
            ' Assigning the value already held changes nothing and does not make the object dirty.
            ' This is why UpdateContractInfo can reach Save with nothing to save.
            If Not _dag.Equals(value) Then
                _dag = value
                ' PropertyHasChanged marks the object dirty, re-runs this property's rules and
                ' raises the change notification for bound controls.
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property

    ''' <summary>
    ''' DataObjectField(True, False) marks the property as the primary key and not an identity
    ''' column for data-bound designers.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)>
    Public ReadOnly Property PropertyId() As String
        Get
            ' Read-only. A property id changes only by creating, fetching or cloning an object.
            Return _propertyId
        End Get
    End Property

    ''' <summary>
    ''' Caption is exported and imported under the same name. It has no fixed lookup rule in
    ''' AddBusinessRules.
    ''' </summary>
    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Caption", True)
            If value Is Nothing Then value = String.Empty
            If Not _caption.Equals(value) Then
                _caption = value
                PropertyHasChanged("Caption")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When the schema lists this field and CATMAPInfoList has no mapping for it, Market is checked
    ''' against the MARKET system codes.
    ''' </summary>
    Public Property Market() As String
        Get
            Return _market
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Market", True)
            If value Is Nothing Then value = String.Empty
            If Not _market.Equals(value) Then
                _market = value
                PropertyHasChanged("Market")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checked against the PRO_TYPE system codes unless a CATMAP mapping applies to the field.
    ''' </summary>
    Public Property PropType() As String
        Get
            Return _propType
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PropType", True)
            If value Is Nothing Then value = String.Empty
            If Not _propType.Equals(value) Then
                _propType = value
                PropertyHasChanged("PropType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checked against the PRO_LOC system codes unless a CATMAP mapping applies to the field.
    ''' </summary>
    Public Property PropLocation() As String
        Get
            Return _propLocation
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PropLocation", True)
            If value Is Nothing Then value = String.Empty
            If Not _propLocation.Equals(value) Then
                _propLocation = value
                PropertyHasChanged("PropLocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as "Y" or empty. Any casing of "y" reads as True.
    ''' </summary>
    Public Property IsPromote() As Boolean
        Get
            Return (_isPromote.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("IsPromote", True)
            ' The comparison uses the getter, so a stored "y" already counts as True, and setting
            ' True leaves it as "y" instead of rewriting it as "Y".
            If (Not Me.IsPromote.Equals(value)) Then
                ' False is stored as an empty string, not "N".
                _isPromote = If(value, "Y", String.Empty)
                PropertyHasChanged("IsPromote")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checked against the PRICE_TYPE system codes unless a CATMAP mapping applies to the field.
    ''' </summary>
    Public Property PriceType() As String
        Get
            Return _priceType
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PriceType", True)
            If value Is Nothing Then value = String.Empty
            If Not _priceType.Equals(value) Then
                _priceType = value
                PropertyHasChanged("PriceType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter formats the stored float to two decimals, so text set here can read back in a
    ''' different form from the one typed.
    ''' </summary>
    Public Property Price() As String
        Get
            Return _price.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Price", True)
            If value Is Nothing Then value = String.Empty
            ' The stored SmartFloat is compared with the raw text through SmartFloat.Equals; the
            ' text is stored only when that comparison reports a difference.
            If Not _price.Equals(value) Then
                _price.Text = value
                PropertyHasChanged("Price")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Price1 through Price4 repeat Price's pattern: raw text in, two-decimal text out, DBValue to
    ''' the database.
    ''' </summary>
    Public Property Price1() As String
        Get
            Return _price1.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Price1", True)
            If value Is Nothing Then value = String.Empty
            If Not _price1.Equals(value) Then
                _price1.Text = value
                PropertyHasChanged("Price1")
            End If
        End Set
    End Property

    Public Property Price2() As String
        Get
            Return _price2.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Price2", True)
            If value Is Nothing Then value = String.Empty
            If Not _price2.Equals(value) Then
                _price2.Text = value
                PropertyHasChanged("Price2")
            End If
        End Set
    End Property

    Public Property Price3() As String
        Get
            Return _price3.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Price3", True)
            If value Is Nothing Then value = String.Empty
            If Not _price3.Equals(value) Then
                _price3.Text = value
                PropertyHasChanged("Price3")
            End If
        End Set
    End Property

    Public Property Price4() As String
        Get
            Return _price4.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Price4", True)
            If value Is Nothing Then value = String.Empty
            If Not _price4.Equals(value) Then
                _price4.Text = value
                PropertyHasChanged("Price4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checked against the PRO_AGE system codes unless a CATMAP mapping applies to the field.
    ''' </summary>
    Public Property Age() As String
        Get
            Return _age
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Age", True)
            If value Is Nothing Then value = String.Empty
            If Not _age.Equals(value) Then
                _age = value
                PropertyHasChanged("Age")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checked against the PRO_STATUS system codes unless a CATMAP mapping applies.
    ''' DataPortal_Fetch reads back at most ten characters for it, because STATUS also holds Dag.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Status", True)
            If value Is Nothing Then value = String.Empty
            If Not _status.Equals(value) Then
                _status = value
                PropertyHasChanged("Status")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns SmartDate.Text and the setter writes it. The database and the XML get
    ''' DBValue instead.
    ''' </summary>
    Public Property AgRecvDate() As String
        Get
            Return _agRecvDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AgRecvDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _agRecvDate.Equals(value) Then
                _agRecvDate.Text = value
                PropertyHasChanged("AgRecvDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same SmartDate pattern as AgRecvDate.
    ''' </summary>
    Public Property AgExprDate() As String
        Get
            Return _agExprDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AgExprDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _agExprDate.Equals(value) Then
                _agExprDate.Text = value
                PropertyHasChanged("AgExprDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checked against the SALE_METH system codes unless a CATMAP mapping applies to the field.
    ''' </summary>
    Public Property SaleMethod() As String
        Get
            Return _saleMethod
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SaleMethod", True)
            If value Is Nothing Then value = String.Empty
            If Not _saleMethod.Equals(value) Then
                _saleMethod = value
                PropertyHasChanged("SaleMethod")
            End If
        End Set
    End Property

    Public Property Branch() As String
        Get
            Return _branch
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Branch", True)
            If value Is Nothing Then value = String.Empty
            If Not _branch.Equals(value) Then
                _branch = value
                PropertyHasChanged("Branch")
            End If
        End Set
    End Property

    Public Property Negotiator() As String
        Get
            Return _negotiator
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Negotiator", True)
            If value Is Nothing Then value = String.Empty
            If Not _negotiator.Equals(value) Then
                _negotiator = value
                PropertyHasChanged("Negotiator")
            End If
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Notes", True)
            If value Is Nothing Then value = String.Empty
            If Not _notes.Equals(value) Then
                _notes = value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Street, TownCity, CountryState and ZipPostcode make up the map query in MyGoogleMapUrl, but
    ''' only while LongLat is empty.
    ''' </summary>
    Public Property Street() As String
        Get
            Return _street
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Street", True)
            If value Is Nothing Then value = String.Empty
            If Not _street.Equals(value) Then
                _street = value
                PropertyHasChanged("Street")
            End If
        End Set
    End Property

    Public Property TownCity() As String
        Get
            Return _townCity
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TownCity", True)
            If value Is Nothing Then value = String.Empty
            If Not _townCity.Equals(value) Then
                _townCity = value
                PropertyHasChanged("TownCity")
            End If
        End Set
    End Property

    Public Property CountryState() As String
        Get
            Return _countryState
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CountryState", True)
            If value Is Nothing Then value = String.Empty
            If Not _countryState.Equals(value) Then
                _countryState = value
                PropertyHasChanged("CountryState")
            End If
        End Set
    End Property

    Public Property ZipPostcode() As String
        Get
            Return _zipPostcode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ZipPostcode", True)
            If value Is Nothing Then value = String.Empty
            If Not _zipPostcode.Equals(value) Then
                _zipPostcode = value
                PropertyHasChanged("ZipPostcode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When not empty, LongLat replaces all four address parts in MyGoogleMapUrl. It is not
    ''' exported to XML.
    ''' </summary>
    Public Property LongLat() As String
        Get
            Return _longLat
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LongLat", True)
            If value Is Nothing Then value = String.Empty
            If Not _longLat.Equals(value) Then
                _longLat = value
                PropertyHasChanged("LongLat")
            End If
        End Set
    End Property

    Public Property Owner() As String
        Get
            Return _owner
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Owner", True)
            If value Is Nothing Then value = String.Empty
            If Not _owner.Equals(value) Then
                _owner = value
                PropertyHasChanged("Owner")
            End If
        End Set
    End Property

    Public Property OLegalRep() As String
        Get
            Return _oLegalRep
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OLegalRep", True)
            If value Is Nothing Then value = String.Empty
            If Not _oLegalRep.Equals(value) Then
                _oLegalRep = value
                PropertyHasChanged("OLegalRep")
            End If
        End Set
    End Property

    ''' <summary>
    ''' UpdateContractInfo writes the contract's client id here.
    ''' </summary>
    Public Property Purchaser() As String
        Get
            Return _purchaser
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Purchaser", True)
            If value Is Nothing Then value = String.Empty
            If Not _purchaser.Equals(value) Then
                _purchaser = value
                PropertyHasChanged("Purchaser")
            End If
        End Set
    End Property

    Public Property PLegalRep() As String
        Get
            Return _pLegalRep
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PLegalRep", True)
            If value Is Nothing Then value = String.Empty
            If Not _pLegalRep.Equals(value) Then
                _pLegalRep = value
                PropertyHasChanged("PLegalRep")
            End If
        End Set
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property ShortDesc() As String
        Get
            Return _shortDesc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ShortDesc", True)
            If value Is Nothing Then value = String.Empty
            If Not _shortDesc.Equals(value) Then
                _shortDesc = value
                PropertyHasChanged("ShortDesc")
            End If
        End Set
    End Property

    Public Property Built() As String
        Get
            Return _built
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Built", True)
            If value Is Nothing Then value = String.Empty
            If Not _built.Equals(value) Then
                _built = value
                PropertyHasChanged("Built")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same SmartFloat pattern as the prices. Its unit, PlotAreaUnit, is a separate string that is
    ''' not exported.
    ''' </summary>
    Public Property PlotArea() As String
        Get
            Return _plotArea.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PlotArea", True)
            If value Is Nothing Then value = String.Empty
            If Not _plotArea.Equals(value) Then
                _plotArea.Text = value
                PropertyHasChanged("PlotArea")
            End If
        End Set
    End Property

    Public Property PlotAreaUnit() As String
        Get
            Return _plotAreaUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PlotAreaUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _plotAreaUnit.Equals(value) Then
                _plotAreaUnit = value
                PropertyHasChanged("PlotAreaUnit")
            End If
        End Set
    End Property

    Public Property PlotAreaText() As String
        Get
            Return _plotAreaText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PlotAreaText", True)
            If value Is Nothing Then value = String.Empty
            If Not _plotAreaText.Equals(value) Then
                _plotAreaText = value
                PropertyHasChanged("PlotAreaText")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same SmartFloat pattern as PlotArea. FloorAreaUnit is likewise not exported.
    ''' </summary>
    Public Property FloorArea() As String
        Get
            Return _floorArea.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FloorArea", True)
            If value Is Nothing Then value = String.Empty
            If Not _floorArea.Equals(value) Then
                _floorArea.Text = value
                PropertyHasChanged("FloorArea")
            End If
        End Set
    End Property

    Public Property FloorAreaUnit() As String
        Get
            Return _floorAreaUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FloorAreaUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _floorAreaUnit.Equals(value) Then
                _floorAreaUnit = value
                PropertyHasChanged("FloorAreaUnit")
            End If
        End Set
    End Property

    Public Property FloorAreaText() As String
        Get
            Return _floorAreaText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FloorAreaText", True)
            If value Is Nothing Then value = String.Empty
            If Not _floorAreaText.Equals(value) Then
                _floorAreaText = value
                PropertyHasChanged("FloorAreaText")
            End If
        End Set
    End Property

    ''' <summary>
    ''' An Integer setter, so there is no Nothing step. The comparison and the change notification
    ''' are the same as for the strings.
    ''' </summary>
    Public Property Floors() As Integer
        Get
            Return _floors
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("Floors", True)
            If Not _floors.Equals(value) Then
                _floors = value
                PropertyHasChanged("Floors")
            End If
        End Set
    End Property

    Public Property Bathrooms() As Integer
        Get
            Return _bathrooms
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("Bathrooms", True)
            If Not _bathrooms.Equals(value) Then
                _bathrooms = value
                PropertyHasChanged("Bathrooms")
            End If
        End Set
    End Property

    Public Property Bedrooms() As Integer
        Get
            Return _bedrooms
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("Bedrooms", True)
            If Not _bedrooms.Equals(value) Then
                _bedrooms = value
                PropertyHasChanged("Bedrooms")
            End If
        End Set
    End Property

    Public Property LivingArea() As Integer
        Get
            Return _livingArea
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("LivingArea", True)
            If Not _livingArea.Equals(value) Then
                _livingArea = value
                PropertyHasChanged("LivingArea")
            End If
        End Set
    End Property

    Public Property Garages() As Integer
        Get
            Return _garages
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("Garages", True)
            If Not _garages.Equals(value) Then
                _garages = value
                PropertyHasChanged("Garages")
            End If
        End Set
    End Property

    Public Property TargetClosingDate() As String
        Get
            Return _targetClosingDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TargetClosingDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _targetClosingDate.Equals(value) Then
                _targetClosingDate.Text = value
                PropertyHasChanged("TargetClosingDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' UpdateContractInfo writes the contract's employee id here. ClosedBy is not part of the XML
    ''' export.
    ''' </summary>
    Public Property ClosedBy() As String
        Get
            Return _closedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ClosedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _closedBy.Equals(value) Then
                _closedBy = value
                PropertyHasChanged("ClosedBy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' UpdateContractInfo writes the contract id here. DeletePRO refuses to delete while this names
    ''' a contract that CTR.Exists finds.
    ''' </summary>
    Public Property ContrNo() As String
        Get
            Return _contrNo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ContrNo", True)
            If value Is Nothing Then value = String.Empty
            If Not _contrNo.Equals(value) Then
                _contrNo = value
                PropertyHasChanged("ContrNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' UpdateContractInfo writes the contract's date here through the SmartDate text.
    ''' </summary>
    Public Property ContrDate() As String
        Get
            Return _contrDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ContrDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _contrDate.Equals(value) Then
                _contrDate.Text = value
                PropertyHasChanged("ContrDate")
            End If
        End Set
    End Property

    Public Property SellingPrice() As String
        Get
            Return _sellingPrice.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SellingPrice", True)
            If value Is Nothing Then value = String.Empty
            If Not _sellingPrice.Equals(value) Then
                _sellingPrice.Text = value
                PropertyHasChanged("SellingPrice")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ToXElement exports FeesAmt through this getter, so the XML holds the two-decimal form rather
    ''' than the raw float.
    ''' </summary>
    Public Property FeesAmt() As String
        Get
            Return _feesAmt.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FeesAmt", True)
            If value Is Nothing Then value = String.Empty
            If Not _feesAmt.Equals(value) Then
                _feesAmt.Text = value
                PropertyHasChanged("FeesAmt")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exported through the getter like FeesAmt.
    ''' </summary>
    Public Property VatRate() As String
        Get
            Return _vatRate.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("VatRate", True)
            If value Is Nothing Then value = String.Empty
            If Not _vatRate.Equals(value) Then
                _vatRate.Text = value
                PropertyHasChanged("VatRate")
            End If
        End Set
    End Property

    Public Property Discount() As String
        Get
            Return _discount.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Discount", True)
            If value Is Nothing Then value = String.Empty
            If Not _discount.Equals(value) Then
                _discount.Text = value
                PropertyHasChanged("Discount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' No fixed lookup rule applies to the AnalP fields; only the schema-driven rules in
    ''' AddBusinessRules can check them.
    ''' </summary>
    Public Property AnalP0() As String
        Get
            Return _analP0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP0", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP0.Equals(value) Then
                _analP0 = value
                PropertyHasChanged("AnalP0")
            End If
        End Set
    End Property

    Public Property AnalP1() As String
        Get
            Return _analP1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP1.Equals(value) Then
                _analP1 = value
                PropertyHasChanged("AnalP1")
            End If
        End Set
    End Property

    Public Property AnalP2() As String
        Get
            Return _analP2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP2.Equals(value) Then
                _analP2 = value
                PropertyHasChanged("AnalP2")
            End If
        End Set
    End Property

    Public Property AnalP3() As String
        Get
            Return _analP3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP3.Equals(value) Then
                _analP3 = value
                PropertyHasChanged("AnalP3")
            End If
        End Set
    End Property

    Public Property AnalP4() As String
        Get
            Return _analP4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP4.Equals(value) Then
                _analP4 = value
                PropertyHasChanged("AnalP4")
            End If
        End Set
    End Property

    Public Property AnalP5() As String
        Get
            Return _analP5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP5.Equals(value) Then
                _analP5 = value
                PropertyHasChanged("AnalP5")
            End If
        End Set
    End Property

    Public Property AnalP6() As String
        Get
            Return _analP6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP6.Equals(value) Then
                _analP6 = value
                PropertyHasChanged("AnalP6")
            End If
        End Set
    End Property

    Public Property AnalP7() As String
        Get
            Return _analP7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP7", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP7.Equals(value) Then
                _analP7 = value
                PropertyHasChanged("AnalP7")
            End If
        End Set
    End Property

    Public Property AnalP8() As String
        Get
            Return _analP8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP8.Equals(value) Then
                _analP8 = value
                PropertyHasChanged("AnalP8")
            End If
        End Set
    End Property

    Public Property AnalP9() As String
        Get
            Return _analP9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalP9", True)
            If value Is Nothing Then value = String.Empty
            If Not _analP9.Equals(value) Then
                _analP9 = value
                PropertyHasChanged("AnalP9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A free-text slot with the common string-setter pattern. The ExtDesc fields have no fixed
    ''' rules of their own.
    ''' </summary>
    Public Property ExtDesc01() As String
        Get
            Return _extDesc01
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc01", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc01.Equals(value) Then
                _extDesc01 = value
                PropertyHasChanged("ExtDesc01")
            End If
        End Set
    End Property

    Public Property ExtDesc02() As String
        Get
            Return _extDesc02
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc02", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc02.Equals(value) Then
                _extDesc02 = value
                PropertyHasChanged("ExtDesc02")
            End If
        End Set
    End Property

    Public Property ExtDesc03() As String
        Get
            Return _extDesc03
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc03", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc03.Equals(value) Then
                _extDesc03 = value
                PropertyHasChanged("ExtDesc03")
            End If
        End Set
    End Property

    Public Property ExtDesc04() As String
        Get
            Return _extDesc04
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc04", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc04.Equals(value) Then
                _extDesc04 = value
                PropertyHasChanged("ExtDesc04")
            End If
        End Set
    End Property

    Public Property ExtDesc05() As String
        Get
            Return _extDesc05
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc05", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc05.Equals(value) Then
                _extDesc05 = value
                PropertyHasChanged("ExtDesc05")
            End If
        End Set
    End Property

    Public Property ExtDesc06() As String
        Get
            Return _extDesc06
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc06", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc06.Equals(value) Then
                _extDesc06 = value
                PropertyHasChanged("ExtDesc06")
            End If
        End Set
    End Property

    Public Property ExtDesc07() As String
        Get
            Return _extDesc07
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc07", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc07.Equals(value) Then
                _extDesc07 = value
                PropertyHasChanged("ExtDesc07")
            End If
        End Set
    End Property

    Public Property ExtDesc08() As String
        Get
            Return _extDesc08
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc08", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc08.Equals(value) Then
                _extDesc08 = value
                PropertyHasChanged("ExtDesc08")
            End If
        End Set
    End Property

    Public Property ExtDesc09() As String
        Get
            Return _extDesc09
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc09", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc09.Equals(value) Then
                _extDesc09 = value
                PropertyHasChanged("ExtDesc09")
            End If
        End Set
    End Property

    Public Property ExtDesc10() As String
        Get
            Return _extDesc10
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc10", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc10.Equals(value) Then
                _extDesc10 = value
                PropertyHasChanged("ExtDesc10")
            End If
        End Set
    End Property

    Public ReadOnly Property Updated() As String
        Get
            ' Text of the SmartDate loaded from UPDATED. Saving stamps the column without changing
            ' this value.
            Return _updated.Text
        End Get
    End Property

    Public ReadOnly Property UpdatedBy() As String
        Get
            ' Loaded from UPDATED_BY. Saving stamps the column with the current user code instead
            ' of this value.
            Return _updatedBy
        End Get
    End Property

    Public ReadOnly Property Locked() As String
        Get
            ' Read-only view of the Friend _locked field.
            Return _locked
        End Get
    End Property

    Public Property Img() As Byte()
        Get
            ' Returns the array held, not a copy, so changing its bytes changes this object's
            ' image without going through the setter.
            Return _img
        End Get
        Set(ByVal value As Byte())
            ' Arrays compare by reference. A new array with the same bytes still counts as a
            ' change, and so does any set while _img is Nothing.
            If Not (_img IsNot Nothing AndAlso _img.Equals(value)) Then
                ' Unlike the other setters, this one makes no CanWriteProperty check.
                _img = value
                PropertyHasChanged("Img")
            End If
        End Set
    End Property

#End Region

#Region " Object Interface "

    ''' <summary>
    ''' The Unique ID
    ''' </summary>
    ''' <returns>key value</returns>
    Protected Overrides Function GetIdValue() As Object
        ' Csla's BusinessBase uses this value as the object's identity.
        Return _propertyId
    End Function

    ''' <summary>
    ''' Compares the trimmed id with the trimmed ToString of the argument, so a plain id string can
    ''' be passed. A Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The argument is turned into text first, so both a plain id string and another PRO can be
        ' compared, as long as its ToString gives the id.
        Dim asString As String = IDObject.ToString()
        Dim idString As String = asString.Trim()
        ' Example: an id of " P1 " compared with "P2" trims to "P1" < "P2" and returns -1, and
        ' compared with "P1 " it returns 0. The string operators follow the project's Option
        ' Compare setting.
        If (Me._propertyId.Trim() < idString) Then
            Return -1
        Else
            If (Me._propertyId.Trim() > idString) Then
                Return 1
            Else
                Return 0
            End If
        End If
    End Function
#End Region

#Region " Validation Rules "
    ''' <summary>
    ''' An empty hook that AddBusinessRules calls before the schema rules.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        'none shared common rules
    End Sub

    ''' <summary>
    ''' Rules come from the field schema. Required fields get priority 0, regex patterns priority 1,
    ''' and code checks priority 2. A field mapped in CATMAPInfoList is checked against live codes,
    ''' and then none of the fixed system-code lookups below apply to it.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        'common rules for all versions
        For Each fld As ClassField In ClassSchema(Of PRO)._fieldList
            ' Rules are attached by FieldName, one schema field at a time, so a field missing from
            ' the schema gets no rule from this loop.
            If fld.Required Then
                ' Csla runs lower priorities first, so the required check comes before the pattern
                ' and code checks on the same field.
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, fld.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            End If
            ' A CATMAP mapping wins over the fixed lookups: the ElseIf chain means a mapped field
            ' such as Market is checked against live codes only.
            If CATMAPInfoList.ContainsCode(fld.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            ElseIf fld.FieldID = "_market" Then
                Me.ValidationRules.AddRule(Of PRO, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of PRO, AnalRuleArg), New AnalRuleArg(fld.FieldName, "MARKET"))
            ElseIf fld.FieldID = "_priceType" Then
                Me.ValidationRules.AddRule(Of PRO, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of PRO, AnalRuleArg), New AnalRuleArg(fld.FieldName, "PRICE_TYPE"))
            ElseIf fld.FieldID = "_age" Then
                Me.ValidationRules.AddRule(Of PRO, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of PRO, AnalRuleArg), New AnalRuleArg(fld.FieldName, "PRO_AGE"))
            ElseIf fld.FieldID = "_propLocation" Then
                Me.ValidationRules.AddRule(Of PRO, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of PRO, AnalRuleArg), New AnalRuleArg(fld.FieldName, "PRO_LOC"))
            ElseIf fld.FieldID = "_status" Then
                Me.ValidationRules.AddRule(Of PRO, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of PRO, AnalRuleArg), New AnalRuleArg(fld.FieldName, "PRO_STATUS"))
            ElseIf fld.FieldID = "_propType" Then
                Me.ValidationRules.AddRule(Of PRO, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of PRO, AnalRuleArg), New AnalRuleArg(fld.FieldName, "PRO_TYPE"))
            ElseIf fld.FieldID = "_saleMethod" Then
                Me.ValidationRules.AddRule(Of PRO, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of PRO, AnalRuleArg), New AnalRuleArg(fld.FieldName, "SALE_METH"))
            End If
        Next
        ' The base class adds its rules after these.
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Creates an object with no id and runs the rules at once, so broken rules such as required
    ''' fields are visible before any edit.
    ''' </summary>
    Public Shared Function BlankPRO() As PRO
        ' Built with New rather than through the data portal, so DataPortal_Create does not run
        ' and the id stays unset.
        Dim item As PRO = New PRO()
        item.ValidationRules.CheckRules()
        Return item
    End Function

    ''' <summary>
    ''' Factory method. Creates a new <see cref="PRO" /> object.
    ''' </summary>
    ''' <returns>A reference to the created <see cref="PRO" /> object.</returns>
    Public Shared Function NewPRO(pPropertyId As String) As PRO
        ' Creating a property whose id already exists raises a SecurityException with the NOACCESS
        ' message, not a validation error.
        If KeyDuplicated(pPropertyId) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PRO")))
        End If
        ' DataPortal_Create is marked RunLocal, so the object is created where the call is made,
        ' with the id taken from the criteria.
        Return DataPortal.Create(Of PRO)(New Criteria(pPropertyId))
    End Function


    ''' <summary>
    ''' Unlike NewPRO, this skips the duplicate-key check, so the XML import can build an object for
    ''' an id already in the table.
    ''' </summary>
    Public Shared Function ImportPRO(pPropertyId As String) As PRO
        ' Same creation path as NewPRO, just without KeyDuplicated in front of it.
        Return DataPortal.Create(Of PRO)(New Criteria(pPropertyId))
    End Function

    Public Shared Function NewBO(ID As String) As PRO
        ' ID.Trim means a Nothing id throws here before reaching NewPRO.
        Dim aID As String = ID.Trim()
        ' The trimmed id then faces the duplicate check in NewPRO, so an id padded with spaces is
        ' checked as its trimmed form.
        Return PRO.NewPRO(aID)
    End Function

    ''' <summary>
    ''' Factory method. Loads an <see cref="PRO" /> object, based on given parameters.
    ''' </summary>
    ''' <param name="pPropertyId">The PropertyId parameter of the PRO to fetch.</param>
    ''' <returns>A reference to the fetched <see cref="PRO" /> object.</returns>
    Public Shared Function GetPRO(pPropertyId As String) As PRO
        ' DataPortal.Fetch runs DataPortal_Fetch and returns the loaded object. When no row
        ' matches, no field is loaded from the table and no error is raised here.
        Dim res As PRO = DataPortal.Fetch(Of PRO)(New Criteria(pPropertyId))
        Return res
    End Function

    Public Shared Function GetBO(ID As String) As PRO
        ' Trims before fetching, so " P1 " loads "P1". A Nothing id throws here.
        Dim aID As String = ID.Trim()
        Return PRO.GetPRO(aID)
    End Function

    ''' <summary>
    ''' Factory method. Deletes a <see cref="PRO" /> object, based on given parameters.
    ''' </summary>
    ''' <param name="pPropertyId">The PropertyId of the PRO to delete.</param>
    Public Shared Sub DeletePRO(pPropertyId As String)
        ' The property is fetched only to read ContrNo. The delete itself goes through
        ' DataPortal.Delete with a new criteria.
        Dim aPRO As PRO = GetPRO(pPropertyId)

        ' Deletion is refused while ContrNo points to an existing contract. An empty ContrNo skips
        ' the contract check.
        If Not String.IsNullOrEmpty(aPRO.ContrNo) AndAlso CTR.Exists(aPRO.ContrNo) Then
            ExceptionThower.BusinessRuleStop("This Property has a Contract attached." & _
                                  "It can not be deleted")
        End If
        ' DataPortal.Delete runs DataPortal_Delete, which removes the property row and its child
        ' rows in one batch.
        DataPortal.Delete(New Criteria(pPropertyId))
    End Sub

    ''' <summary>
    ''' Factory method. Saves a PRO.
    ''' </summary>
    ''' <returns>A reference to the saved <see cref="PRO" />.</returns>
    Public Overrides Function Save() As PRO
        ' Saving an unchanged object throws NOTDIRTY instead of returning the object.
        If Not Me.IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        ' Csla's IsSavable requires the object to be valid as well as dirty, so broken rules such
        ' as an empty required field stop the save here with the INVALID message.
        If Not MyBase.IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PRO")))
        End If
        ' ApplyEdit commits any open edit level, because Csla refuses to save a root object that
        ' is still being edited.
        ApplyEdit()
        ' The list cache is cleared before the save as well as in
        ' DataPortal_OnDataPortalInvokeComplete on the server.
        PROInfoList.InvalidateCache()
        ' Csla's Save returns a new instance from the data portal. Callers must keep using the
        ' returned reference, not this one.
        Return MyBase.Save
    End Function

#End Region

#Region " Clone "

    ''' <summary>
    ''' The copy gets the new trimmed id and is marked new. Its rooms and features are marked new so
    ''' they are inserted under that id, and its events are dropped.
    ''' </summary>
    Public Function ClonePRO(ID As String) As PRO
        ' Csla's Clone makes a deep copy by serialization, so the clone's rooms, features and
        ' events are copies, not shared with this object.
        Dim res As PRO = MyBase.Clone
        Dim aID As String = ID.Trim()
        ' The field is set directly because PropertyId has no setter.
        res._propertyId = aID
        ' MarkNew makes Csla treat the clone as an insert on its next save.
        res.MarkNew()
        For Each rm As PRR In res.Rooms
            rm.MarkAsNew()
        Next
        For Each ft As PRF In res.Features
            ft.MarkAsNew()
        Next
        res.Events.Clear()
        ' ApplyEdit commits the changes made to the clone so it can be saved at once.
        res.ApplyEdit()
        Return res
    End Function

    Public Function CloneByID(Id As String) As ICloneNew Implements ICloneNew.CloneByID
        ' Lets generic cloning code produce a copy under a new id through the ICloneNew interface.
        Return Me.ClonePRO(Id)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads default values for the <see cref="PRO" /> object properties.
    ''' </summary>
    <Csla.RunLocal()>
    Private Sub DataPortal_Create(criteria As Criteria)
        ' The id is set before the rules run, so rules that depend on it see the final value.
        _propertyId = criteria._propertyId

        ' CheckRules runs every rule, so the new object's broken-rule list is current before it is
        ' returned.
        Me.ValidationRules.CheckRules()
    End Sub


    ''' <summary>
    ''' Loads a <see cref="PRO" /> object from the database, based on given criteria.
    ''' </summary>
    ''' <param name="criteria">The PropertyId parameter of the PRO to fetch.</param>
    Private Sub DataPortal_Fetch(criteria As Criteria)

        ' perform the Linq query
        Dim props As IQueryable(Of velvatix_REM_PROPERTY)
        ' The data context from ContextManager is shared for the whole Using block and passed to
        ' the three child loaders.
        Using ctx = ContextManager(Of REDataContext).GetDataContext()
            Dim qc = ctx.DataContext
            ' The LINQ to SQL query is deferred and runs when the For Each below enumerates it.
            props = From row In qc.velvatix_REM_PROPERTies
                         Where (row.DTB = Me._DTB _
                               AndAlso row.SITE = Me._SITE _
                               AndAlso row.PROPERTY_ID = criteria._propertyId)

            ' load the resulting data into the business object
            For Each row In props
                ' Text columns are trimmed on load, and most are trimmed again on save.
                _propertyId = row.PROPERTY_ID.Trim()
                _caption = row.CAPTION.Trim()
                _market = row.MARKET.Trim()
                _propType = row.PROP_TYPE.Trim()
                _propLocation = row.PROP_LOCATION.Trim()
                _isPromote = row.IS_PROMOTE.Trim()
                _priceType = row.PRICE_TYPE.Trim()
                ' Numeric columns go into SmartFloat.Text without Trim, leaving their conversion
                ' to SmartFloat.
                _price.Text = row.PRICE
                _price1.Text = row.PRICE1
                _price2.Text = row.PRICE2
                _price3.Text = row.PRICE3
                _price4.Text = row.PRICE4
                _age = row.AGE.Trim()
                ' The STATUS column packs two values: characters 0-9 hold Status and 10-14 hold
                ' Dag. Padding to 15 first keeps both Substring calls in range when the stored
                ' text is shorter. For example, "LISTED" becomes "LISTED" plus nine spaces, giving
                ' Status "LISTED" and Dag "".
                Dim sStat = row.STATUS.PadRight(15)
                _status = sStat.Substring(0, 10).Trim()
                _dag = sStat.Substring(10, 5).Trim()
                _agRecvDate.Text = row.AG_RECV_DATE
                _agExprDate.Text = row.AG_EXPR_DATE
                _saleMethod = row.SALE_METHOD.Trim()
                _branch = row.BRANCH.Trim()
                _negotiator = row.NEGOTIATOR.Trim()
                _notes = row.NOTES.Trim()
                _street = row.STREET.Trim()
                _townCity = row.TOWN_CITY.Trim()
                _countryState = row.COUNTRY_STATE.Trim()
                _zipPostcode = row.ZIP_POSTCODE.Trim()
                ' LONG_LAT is the one text column guarded for NULL before trimming.
                _longLat = StrUtilities.Nz(row.LONG_LAT, String.Empty).Trim()
                _owner = row.OWNER.Trim()
                _oLegalRep = row.O_LEGAL_REP.Trim()
                _purchaser = row.PURCHASER.Trim()
                _pLegalRep = row.P_LEGAL_REP.Trim()
                _descriptn = row.DESCRIPTN.Trim()
                _shortDesc = row.SHORT_DESC.Trim()
                _built = row.BUILT.Trim()
                _plotArea.Text = row.PLOT_AREA
                _plotAreaUnit = row.PLOT_AREA_UNIT.Trim()
                _plotAreaText = row.PLOT_AREA_TEXT.Trim()
                _floorArea.Text = row.FLOOR_AREA
                _floorAreaUnit = row.FLOOR_AREA_UNIT.Trim()
                _floorAreaText = row.FLOOR_AREA_TEXT.Trim()
                ' Integer columns are assigned directly.
                _floors = row.FLOORS
                _bathrooms = row.BATHROOMS
                _bedrooms = row.BEDROOMS
                _livingArea = row.LIVING_AREA
                _garages = row.GARAGES
                _targetClosingDate.Text = row.TARGET_CLOSING_DATE
                _closedBy = row.CLOSED_BY.Trim()
                _contrNo = row.CONTR_NO.Trim()
                _contrDate.Text = row.CONTR_DATE
                _sellingPrice.Text = row.SELLING_PRICE
                _feesAmt.Text = row.FEES_AMT
                _vatRate.Text = row.VAT_RATE
                _discount.Text = row.DISCOUNT
                _analP0 = row.ANAL_P0.Trim()
                _analP1 = row.ANAL_P1.Trim()
                _analP2 = row.ANAL_P2.Trim()
                _analP3 = row.ANAL_P3.Trim()
                _analP4 = row.ANAL_P4.Trim()
                _analP5 = row.ANAL_P5.Trim()
                _analP6 = row.ANAL_P6.Trim()
                _analP7 = row.ANAL_P7.Trim()
                _analP8 = row.ANAL_P8.Trim()
                _analP9 = row.ANAL_P9.Trim()
                _extDesc01 = row.EXT_DESC01.Trim()
                _extDesc02 = row.EXT_DESC02.Trim()
                _extDesc03 = row.EXT_DESC03.Trim()
                _extDesc04 = row.EXT_DESC04.Trim()
                _extDesc05 = row.EXT_DESC05.Trim()
                _extDesc06 = row.EXT_DESC06.Trim()
                _extDesc07 = row.EXT_DESC07.Trim()
                _extDesc08 = row.EXT_DESC08.Trim()
                _extDesc09 = row.EXT_DESC09.Trim()
                _extDesc10 = row.EXT_DESC10.Trim()
                ' The UPDATED column goes into the SmartDate behind the read-only Updated
                ' property.
                _updated.Text = row.UPDATED
                _updatedBy = row.UPDATED_BY.Trim()
                _locked = row.LOCKED.Trim()
                ' A NULL IMG leaves _img as it was.
                If Not row.IMG Is Nothing Then
                    ' ToArray turns the column value into the byte array that Img and ToXElement
                    ' use.
                    Me._img = row.IMG.ToArray
                End If
            Next

            ' Rooms, features and events are loaded through the same data context as the property
            ' row.
            Me._rooms = PRRs.GetPRRs(ctx, Me)
            ' The features list replaces any list made earlier by reading Features.
            Me._features = PRFs.GetPRFs(ctx, Me)
            Me._events = PREs.GetPREs(ctx, Me)
        End Using

    End Sub
    ''' <summary>
    ''' Inserts a new <see cref="PRO" /> object in the database.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        ' One connection serves the property row and all three child lists.
        Using cn As ConnectionManager = ConnectionManager.GetManager()
            Using cm = cn.Connection.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                ' The same stored procedure serves new and existing rows, because
                ' DataPortal_Update calls this method too.
                cm.CommandText = "velvatix_PRO_InsertUpdate"
                AddInsertParameters(cm)
                ' The property row is written before any child list.
                cm.ExecuteNonQuery()

                ' The child collections are written after the property row and share its
                ' connection. Each receives this object as parent.
                Events.Update(cn.Connection, Me)
                Rooms.Update(cn.Connection, Me)

                Features.Update(cn.Connection, Me)


            End Using
        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)

        ' The scope keys are sent as held, without Trim.
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@SITE", _SITE)
        ' Trim keeps padded ids from being stored with their spaces.
        cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
        cm.Parameters.AddWithValue("@CAPTION", _caption.Trim)
        cm.Parameters.AddWithValue("@MARKET", _market.Trim)
        cm.Parameters.AddWithValue("@PROP_TYPE", _propType.Trim)
        cm.Parameters.AddWithValue("@PROP_LOCATION", _propLocation.Trim)
        ' IS_PROMOTE is sent as held: "Y", another casing of it, or empty.
        cm.Parameters.AddWithValue("@IS_PROMOTE", _isPromote)
        cm.Parameters.AddWithValue("@PRICE_TYPE", _priceType.Trim)
        ' DBValue gives the database form of each SmartFloat, not the two-decimal text the getter
        ' shows.
        cm.Parameters.AddWithValue("@PRICE", _price.DBValue)
        cm.Parameters.AddWithValue("@PRICE1", _price1.DBValue)
        cm.Parameters.AddWithValue("@PRICE2", _price2.DBValue)
        cm.Parameters.AddWithValue("@PRICE3", _price3.DBValue)
        cm.Parameters.AddWithValue("@PRICE4", _price4.DBValue)
        cm.Parameters.AddWithValue("@AGE", _age.Trim)
        ' This is the reverse of the split in DataPortal_Fetch: Status padded to 10, then Dag
        ' padded to 5. For example, Status "LISTED" and Dag "A1" are sent as "LISTED    A1".
        ' Changing either width here means changing the Substring offsets in the fetch too.
        Dim sStatus = _status.PadRight(10) & _dag.PadRight(5)
        ' Trim removes the padding when Dag is empty. Example: Status "LISTED" with Dag "" becomes
        ' "LISTED" plus fourteen spaces and is sent as "LISTED".
        cm.Parameters.AddWithValue("@STATUS", sStatus.Trim)
        cm.Parameters.AddWithValue("@AG_RECV_DATE", _agRecvDate.DBValue)
        cm.Parameters.AddWithValue("@AG_EXPR_DATE", _agExprDate.DBValue)
        cm.Parameters.AddWithValue("@SALE_METHOD", _saleMethod.Trim)
        cm.Parameters.AddWithValue("@BRANCH", _branch.Trim)
        cm.Parameters.AddWithValue("@NEGOTIATOR", _negotiator.Trim)
        cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
        cm.Parameters.AddWithValue("@STREET", _street.Trim)
        cm.Parameters.AddWithValue("@TOWN_CITY", _townCity.Trim)
        cm.Parameters.AddWithValue("@COUNTRY_STATE", _countryState.Trim)
        cm.Parameters.AddWithValue("@ZIP_POSTCODE", _zipPostcode.Trim)
        cm.Parameters.AddWithValue("@LONG_LAT", _longLat.Trim)
        cm.Parameters.AddWithValue("@OWNER", _owner.Trim)
        cm.Parameters.AddWithValue("@O_LEGAL_REP", _oLegalRep.Trim)
        cm.Parameters.AddWithValue("@PURCHASER", _purchaser.Trim)
        cm.Parameters.AddWithValue("@P_LEGAL_REP", _pLegalRep.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@SHORT_DESC", _shortDesc.Trim)
        cm.Parameters.AddWithValue("@BUILT", _built.Trim)
        cm.Parameters.AddWithValue("@PLOT_AREA", _plotArea.DBValue)
        ' The area units are the only text fields here sent untrimmed apart from IS_PROMOTE and
        ' LOCKED.
        cm.Parameters.AddWithValue("@PLOT_AREA_UNIT", _plotAreaUnit)
        cm.Parameters.AddWithValue("@PLOT_AREA_TEXT", _plotAreaText.Trim)
        cm.Parameters.AddWithValue("@FLOOR_AREA", _floorArea.DBValue)
        cm.Parameters.AddWithValue("@FLOOR_AREA_UNIT", _floorAreaUnit)
        cm.Parameters.AddWithValue("@FLOOR_AREA_TEXT", _floorAreaText.Trim)
        ' The counts go as plain integers.
        cm.Parameters.AddWithValue("@FLOORS", _floors)
        cm.Parameters.AddWithValue("@BATHROOMS", _bathrooms)
        cm.Parameters.AddWithValue("@BEDROOMS", _bedrooms)
        cm.Parameters.AddWithValue("@LIVING_AREA", _livingArea)
        cm.Parameters.AddWithValue("@GARAGES", _garages)
        cm.Parameters.AddWithValue("@TARGET_CLOSING_DATE", _targetClosingDate.DBValue)
        cm.Parameters.AddWithValue("@CLOSED_BY", _closedBy.Trim)
        cm.Parameters.AddWithValue("@CONTR_NO", _contrNo.Trim)
        cm.Parameters.AddWithValue("@CONTR_DATE", _contrDate.DBValue)
        cm.Parameters.AddWithValue("@SELLING_PRICE", _sellingPrice.DBValue)
        cm.Parameters.AddWithValue("@FEES_AMT", _feesAmt.DBValue)
        cm.Parameters.AddWithValue("@VAT_RATE", _vatRate.DBValue)
        cm.Parameters.AddWithValue("@DISCOUNT", _discount.DBValue)
        cm.Parameters.AddWithValue("@ANAL_P0", _analP0.Trim)
        cm.Parameters.AddWithValue("@ANAL_P1", _analP1.Trim)
        cm.Parameters.AddWithValue("@ANAL_P2", _analP2.Trim)
        cm.Parameters.AddWithValue("@ANAL_P3", _analP3.Trim)
        cm.Parameters.AddWithValue("@ANAL_P4", _analP4.Trim)
        cm.Parameters.AddWithValue("@ANAL_P5", _analP5.Trim)
        cm.Parameters.AddWithValue("@ANAL_P6", _analP6.Trim)
        cm.Parameters.AddWithValue("@ANAL_P7", _analP7.Trim)
        cm.Parameters.AddWithValue("@ANAL_P8", _analP8.Trim)
        cm.Parameters.AddWithValue("@ANAL_P9", _analP9.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC01", _extDesc01.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC02", _extDesc02.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC03", _extDesc03.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC04", _extDesc04.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC05", _extDesc05.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC06", _extDesc06.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC07", _extDesc07.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC08", _extDesc08.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC09", _extDesc09.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC10", _extDesc10.Trim)
        ' The UPDATED and UPDATED_BY columns are always stamped with today and the current user.
        ' The Updated and UpdatedBy fields are never sent.
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate())
        cm.Parameters.AddWithValue("@UPDATED_BY", Context.velvatixContext.CurrentUserCode())
        ' LOCKED is sent untrimmed, exactly as loaded or set.
        cm.Parameters.AddWithValue("@LOCKED", _locked)
        ' A parameter whose value is Nothing is treated as not supplied. SqlBinary.Null sends an
        ' explicit database NULL for a missing image.
        If _img Is Nothing Then
            cm.Parameters.AddWithValue("@IMG", System.Data.SqlTypes.SqlBinary.Null)
        Else
            cm.Parameters.AddWithValue("@IMG", _img)
        End If
    End Sub

    ''' <summary>
    ''' Updates in the database all changes made to the <see cref="PRO" /> object.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        ' An update sends the full row through the same stored procedure as an insert. A new
        ' column therefore needs adding only once, in AddInsertParameters.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Csla calls this when a root object marked for deletion is saved. It deletes by the
        ' object's current id through the same batch as DeletePRO.
        DataPortal_Delete(New Criteria(_propertyId))
    End Sub

    ''' <summary>
    ''' Self deletes the <see cref="PRO" /> object from database.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        ' One batch removes the property row and its features, events and rooms.
        Using cn As ConnectionManager = ConnectionManager.GetManager()
            ' The four DELETE statements travel as one command text and share the three
            ' parameters.
            Dim sql = <script>
DELETE from velvatix_REM_PROPERTY WHERE DTB=@DTB AND SITE=@SITE AND PROPERTY_ID=@PROPERTY_ID
DELETE from velvatix_REM_PROPERTY_FEATURES WHERE DTB=@DTB AND SITE=@SITE AND PROPERTY_ID=@PROPERTY_ID
DELETE from velvatix_REM_PROPERTY_EVENT WHERE DTB=@DTB AND SITE=@SITE AND PROPERTY_ID=@PROPERTY_ID
DELETE from velvatix_REM_PROPERTY_ROOMS WHERE DTB=@DTB AND SITE=@SITE AND PROPERTY_ID=@PROPERTY_ID
                              </script>.Value.Trim()
            Using cm = cn.Connection.CreateSQLCommand()
                cm.CommandType = CommandType.Text
                cm.CommandText = sql.Trim
                ' Nothing values become empty strings so each parameter is actually sent; an
                ' unsent parameter would make the batch fail.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@SITE", If(_SITE, String.Empty))
                cm.Parameters.AddWithValue("@PROPERTY_ID", If(criteria._propertyId, String.Empty))
                ' ExecuteNonQuery runs all four statements in a single round trip.
                cm.ExecuteNonQuery()
            End Using
            ' After the rows are deleted the object is marked new, so saving it again inserts it
            ' rather than updating.
            Me.MarkNew()
        End Using
    End Sub

    ''' <summary>
    ''' Csla calls this after each data portal operation this object goes through.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(e As Csla.DataPortalEventArgs)
        ' The shared list cache is only cleared when the data portal call ran on the server.
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            PROInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Check if a PRO identified by key exists in the database
    ''' </summary>
    ''' <returns>true if PRO exists</returns>
    Public Shared Function Exists(pPropertyId As String) As Boolean
        ' This answers from the PRO info list lookup. KeyDuplicated queries the table directly
        ' instead.
        Dim aPropertyId = pPropertyId
        ' ContainsCode receives Nothing as its second argument, as the other ContainsCode calls in
        ' this class do.
        Return PROInfoList.ContainsCode(aPropertyId, Nothing)
    End Function

    Public Shared Function KeyDuplicated(pPropertyId As String) As Boolean
        ' DataPortal.Execute returns the command after DataPortal_Execute has run, wherever the
        ' portal ran it, and the returned instance carries the Exists result back.
        Dim cmd As ExistsCommand = DataPortal.Execute(New ExistsCommand(pPropertyId))
        Return cmd.Exists
    End Function

#End Region

#Region " IGenPartObject "

    Public Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
        Return ClonePRO(newId)
    End Function

    Public Function getBO1(id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' The standard reference commands, then a "|" entry, then the two property-specific commands.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' The standard commands are copied into a List so that the separator and the two property
        ' commands can be appended.
        Dim cmds = velvatix.Helper.Action.StandardReferenceCommands().ToList
        cmds.Add("|")
        cmds.Add("PropertyEvent")
        cmds.Add("GoogleMaps")
        Return cmds.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        ' Full type name, including the namespace.
        Return GetType(PRO).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        ' The Leaf of the full type name, the same text Get_TransType returns.
        Return GetType(PRO).ToString.Leaf
    End Function

    Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
        ' The query list comes from PROInfoList, the list whose cache Save and
        ' DataPortal_OnDataPortalInvokeComplete clear.
        Return PROInfoList.GetPROInfoList
    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Criteria for <see cref="PRO" /> type.
    ''' </summary>
    <Serializable()>
    Private Class Criteria
        ''' <summary>
        ''' The id defaults to empty; the constructor replaces it.
        ''' </summary>
        Public _propertyId As String = String.Empty
        ''' <summary>
        ''' The id is stored as given, with no Trim. NewBO and GetBO trim before they reach here.
        ''' </summary>
        Public Sub New(pPropertyId As String)
            _propertyId = pPropertyId
        End Sub
    End Class

    ''' <summary>
    ''' Serializable so the command can cross the data portal and come back with its result.
    ''' </summary>
    <Serializable()>
    Private Class ExistsCommand
        Inherits Csla.CommandBase
        ''' <summary>
        ''' Public fields that travel with the command to wherever DataPortal_Execute runs.
        ''' </summary>
        Public _DTB As String = String.Empty
        Public _propertyId As String = String.Empty
        Public Sub New(pPropertyId As String)
            ' The DTB is captured when the command is built on the calling side, before the data
            ' portal runs it.
            Me._DTB = Context.velvatixContext.CurrentBECode
            Me._propertyId = pPropertyId
        End Sub
        ''' <summary>
        ''' Set only by DataPortal_Execute. It stays False until the command has been run.
        ''' </summary>
        Private mExists As Boolean

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Protected Overrides Sub DataPortal_Execute()
            Using ctx = ContextManager(Of REDataContext).GetDataContext
                Dim qc = ctx.DataContext
                ' The duplicate check filters by DTB and property id only, not by SITE. An id used
                ' in any site of the current DTB counts as taken.
                Dim result = From row In qc.velvatix_REM_PROPERTies
                             Where (row.DTB = Me._DTB _
                                   AndAlso row.PROPERTY_ID = Me._propertyId)
                ' Count runs as a SQL count, so no rows are loaded just to test for a match.
                mExists = (result.Count() > 0)
            End Using
        End Sub
    End Class

#End Region

End Class

#End Region

End Namespace
