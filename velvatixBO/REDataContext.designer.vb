Imports System.Data.Linq.Mapping

' LINQ to SQL mapping of the real-estate (RE) tables; the tables are in database/schema.sql.
Partial Public Class REDataContext
    Inherits System.Data.Linq.DataContext

    Private Shared mappingSource As MappingSource = New AttributeMappingSource

    Public Sub New()
        MyBase.New(My.MySettings.Default.ConStr, mappingSource)
    End Sub

    Public Sub New(ByVal connection As String)
        MyBase.New(connection, mappingSource)
    End Sub

    Public Sub New(ByVal connection As System.Data.IDbConnection)
        MyBase.New(connection, mappingSource)
    End Sub

    Public ReadOnly Property velvatix_REM_ROOM_TYPEs() As System.Data.Linq.Table(Of Global.velvatix.BO.velvatix_REM_ROOM_TYPE)
        Get
            Return Me.GetTable(Of Global.velvatix.BO.velvatix_REM_ROOM_TYPE)
        End Get
    End Property

    Public ReadOnly Property velvatix_REM_PROPERTies() As System.Data.Linq.Table(Of Global.velvatix.BO.velvatix_REM_PROPERTY)
        Get
            Return Me.GetTable(Of Global.velvatix.BO.velvatix_REM_PROPERTY)
        End Get
    End Property

    Public ReadOnly Property velvatix_REM_PROPERTY_ROOMs() As System.Data.Linq.Table(Of Global.velvatix.BO.velvatix_REM_PROPERTY_ROOM)
        Get
            Return Me.GetTable(Of Global.velvatix.BO.velvatix_REM_PROPERTY_ROOM)
        End Get
    End Property

    Public ReadOnly Property velvatix_REM_PROPERTY_FEATUREs() As System.Data.Linq.Table(Of Global.velvatix.BO.velvatix_REM_PROPERTY_FEATURE)
        Get
            Return Me.GetTable(Of Global.velvatix.BO.velvatix_REM_PROPERTY_FEATURE)
        End Get
    End Property

    Public ReadOnly Property velvatix_REM_PROPERTY_EVENTs() As System.Data.Linq.Table(Of Global.velvatix.BO.velvatix_REM_PROPERTY_EVENT)
        Get
            Return Me.GetTable(Of Global.velvatix.BO.velvatix_REM_PROPERTY_EVENT)
        End Get
    End Property

    Public ReadOnly Property velvatix_REM_PROPERTY_IMAGEs() As System.Data.Linq.Table(Of Global.velvatix.BO.velvatix_REM_PROPERTY_IMAGE)
        Get
            Return Me.GetTable(Of Global.velvatix.BO.velvatix_REM_PROPERTY_IMAGE)
        End Get
    End Property

    Public ReadOnly Property velvatix_CONTRACTs() As System.Data.Linq.Table(Of Global.velvatix.BO.velvatix_CONTRACT)
        Get
            Return Me.GetTable(Of Global.velvatix.BO.velvatix_CONTRACT)
        End Get
    End Property
End Class

<Table(Name:="dbo.velvatix_REM_ROOM_TYPE")> _
Partial Public Class velvatix_REM_ROOM_TYPE
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property DTB As String
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SITE As String
    <Column(DbType:="NVarChar(60) NOT NULL", IsPrimaryKey:=True)> Public Property ROOM_TYPE As String
    <Column(DbType:="NVarChar(255)")> Public Property LOOKUP As String
    <Column(DbType:="NVarChar(255)")> Public Property DESCRIPTN As String
    <Column(DbType:="Image", UpdateCheck:=UpdateCheck.Never)> Public Property IMG As System.Data.Linq.Binary
End Class

<Table(Name:="dbo.velvatix_REM_PROPERTY")> _
Partial Public Class velvatix_REM_PROPERTY
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property DTB As String
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SITE As String
    <Column(DbType:="NVarChar(60) NOT NULL", IsPrimaryKey:=True)> Public Property PROPERTY_ID As String
    <Column(DbType:="NVarChar(255)")> Public Property CAPTION As String
    <Column(DbType:="NVarChar(255)")> Public Property MARKET As String
    <Column(DbType:="NVarChar(255)")> Public Property PROP_TYPE As String
    <Column(DbType:="NVarChar(255)")> Public Property PROP_LOCATION As String
    <Column(DbType:="NVarChar(255)")> Public Property IS_PROMOTE As String
    <Column(DbType:="NVarChar(255)")> Public Property PRICE_TYPE As String
    <Column(DbType:="Decimal(18,3)")> Public Property PRICE As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property PRICE1 As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property PRICE2 As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property PRICE3 As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property PRICE4 As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property AGE As String
    <Column(DbType:="NVarChar(255)")> Public Property STATUS As String
    <Column(DbType:="Int")> Public Property AG_RECV_DATE As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property AG_EXPR_DATE As Nullable(Of Integer)
    <Column(DbType:="NVarChar(255)")> Public Property SALE_METHOD As String
    <Column(DbType:="NVarChar(255)")> Public Property BRANCH As String
    <Column(DbType:="NVarChar(255)")> Public Property NEGOTIATOR As String
    <Column(DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> Public Property NOTES As String
    <Column(DbType:="NVarChar(255)")> Public Property STREET As String
    <Column(DbType:="NVarChar(255)")> Public Property TOWN_CITY As String
    <Column(DbType:="NVarChar(255)")> Public Property COUNTRY_STATE As String
    <Column(DbType:="NVarChar(255)")> Public Property ZIP_POSTCODE As String
    <Column(DbType:="NVarChar(255)")> Public Property LONG_LAT As String
    <Column(DbType:="NVarChar(255)")> Public Property OWNER As String
    <Column(DbType:="NVarChar(255)")> Public Property O_LEGAL_REP As String
    <Column(DbType:="NVarChar(255)")> Public Property PURCHASER As String
    <Column(DbType:="NVarChar(255)")> Public Property P_LEGAL_REP As String
    <Column(DbType:="NVarChar(255)")> Public Property DESCRIPTN As String
    <Column(DbType:="NVarChar(255)")> Public Property SHORT_DESC As String
    <Column(DbType:="NVarChar(255)")> Public Property BUILT As String
    <Column(DbType:="Decimal(18,3)")> Public Property PLOT_AREA As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property PLOT_AREA_UNIT As String
    <Column(DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> Public Property PLOT_AREA_TEXT As String
    <Column(DbType:="Decimal(18,3)")> Public Property FLOOR_AREA As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property FLOOR_AREA_UNIT As String
    <Column(DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> Public Property FLOOR_AREA_TEXT As String
    <Column(DbType:="Int")> Public Property FLOORS As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property BATHROOMS As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property BEDROOMS As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property LIVING_AREA As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property GARAGES As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property TARGET_CLOSING_DATE As Nullable(Of Integer)
    <Column(DbType:="NVarChar(255)")> Public Property CLOSED_BY As String
    <Column(DbType:="NVarChar(255)")> Public Property CONTR_NO As String
    <Column(DbType:="Int")> Public Property CONTR_DATE As Nullable(Of Integer)
    <Column(DbType:="Decimal(18,3)")> Public Property SELLING_PRICE As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property FEES_AMT As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property VAT_RATE As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property DISCOUNT As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P0 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P1 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P2 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P3 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P4 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P5 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P6 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P7 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P8 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_P9 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC01 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC02 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC03 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC04 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC05 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC06 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC07 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC08 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC09 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC10 As String
    <Column(DbType:="Int")> Public Property UPDATED As Nullable(Of Integer)
    <Column(DbType:="NVarChar(255)")> Public Property UPDATED_BY As String
    <Column(DbType:="NVarChar(255)")> Public Property LOCKED As String
    <Column(DbType:="Image", UpdateCheck:=UpdateCheck.Never)> Public Property IMG As System.Data.Linq.Binary
End Class

<Table(Name:="dbo.velvatix_REM_PROPERTY_ROOMS")> _
Partial Public Class velvatix_REM_PROPERTY_ROOM
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property DTB As String
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SITE As String
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property AUTO_ID As Integer
    <Column(DbType:="NVarChar(255)")> Public Property PROPERTY_ID As String
    <Column(DbType:="Int")> Public Property ROOM_NO As Nullable(Of Integer)
    <Column(DbType:="NVarChar(255)")> Public Property ROOM_TYPE As String
    <Column(DbType:="NVarChar(255)")> Public Property DIMENSIONS As String
    <Column(DbType:="NVarChar(255)")> Public Property FLOOR As String
    <Column(DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> Public Property COMMENTS As String
End Class

<Table(Name:="dbo.velvatix_REM_PROPERTY_FEATURES")> _
Partial Public Class velvatix_REM_PROPERTY_FEATURE
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property DTB As String
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SITE As String
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property AUTO_ID As Integer
    <Column(DbType:="NVarChar(255)")> Public Property PROPERTY_ID As String
    <Column(DbType:="NVarChar(255)")> Public Property FEATURE_ID As String
    <Column(DbType:="NVarChar(255)")> Public Property FEATURE_TYPE As String
    <Column(DbType:="NVarChar(255)")> Public Property DESCRIPTN As String
End Class

<Table(Name:="dbo.velvatix_REM_PROPERTY_EVENT")> _
Partial Public Class velvatix_REM_PROPERTY_EVENT
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property DTB As String
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SITE As String
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property AUTO_ID As Integer
    <Column(DbType:="NVarChar(60)")> Public Property PROPERTY_ID As String
    <Column(DbType:="Int")> Public Property EVENT_TYPE As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property EVENT_NO As Nullable(Of Integer)
    <Column(DbType:="NVarChar(255)")> Public Property SUBJECT As String
    <Column(DbType:="DateTime")> Public Property START_DATE As Nullable(Of Date)
    <Column(DbType:="DateTime")> Public Property END_DATE As Nullable(Of Date)
    <Column(DbType:="NVarChar(255)")> Public Property AGENT As String
    <Column(DbType:="NVarChar(255)")> Public Property CUSTOMER As String
    <Column(DbType:="Decimal(18,3)")> Public Property OFFER As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property OFFER_ACCEPTED As String
    <Column(DbType:="NVarChar(255)")> Public Property CLOSING_TYPE As String
    <Column(DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> Public Property NOTES As String
    <Column(DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> Public Property CONDITIONS As String
End Class

<Table(Name:="dbo.velvatix_CONTRACT")> _
Partial Public Class velvatix_CONTRACT
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property DTB As String
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SITE As String
    <Column(DbType:="NVarChar(60) NOT NULL", IsPrimaryKey:=True)> Public Property CONTRACT_ID As String
    <Column(DbType:="NVarChar(255)")> Public Property TITLE As String
    <Column(DbType:="NVarChar(255)")> Public Property CLIENT_ID As String
    <Column(DbType:="NVarChar(255)")> Public Property PROPERTY_ID As String
    <Column(DbType:="NVarChar(255)")> Public Property EMPL_ID As String
    <Column(DbType:="NVarChar(255)")> Public Property SIGNED_BY As String
    <Column(DbType:="Int")> Public Property CONTR_DATE As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property START_DATE As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property END_DATE As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property ANNUAL_REV_DATE As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property NOTIFY_DAYS As Nullable(Of Integer)
    <Column(DbType:="Decimal(18,3)")> Public Property AMOUNT As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property TAX_RATE As String
    <Column(DbType:="NVarChar(255)")> Public Property CONV_CODE As String
    <Column(DbType:="NVarChar(255)")> Public Property PAYMT_TERMS As String
    <Column(DbType:="NVarChar(255)")> Public Property PAYMT_DESC As String
    <Column(DbType:="NVarChar(255)")> Public Property CONTR_TEMPLATE As String
    <Column(DbType:="Int")> Public Property CONTR_STATUS As Nullable(Of Integer)
    <Column(DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> Public Property NOTES As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O0 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O1 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O2 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O3 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O4 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O5 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O6 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O7 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O8 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_O9 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC01 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC02 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC03 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC04 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC05 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC06 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC07 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC08 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC09 As String
    <Column(DbType:="NVarChar(255)")> Public Property EXT_DESC10 As String
    <Column(DbType:="Int")> Public Property UPDATED As Nullable(Of Integer)
    <Column(DbType:="NVarChar(255)")> Public Property UPDATED_BY As String
End Class
