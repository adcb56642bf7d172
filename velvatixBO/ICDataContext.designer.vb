Imports System.Data.Linq.Mapping

' LINQ to SQL mapping of the item-supplier table SSRFITS (PO); the table is in database/schema.sql.
Partial Public Class ICDataContext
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

    Public ReadOnly Property SSRFITS() As System.Data.Linq.Table(Of Global.velvatix.BO.SSRFITS)
        Get
            Return Me.GetTable(Of Global.velvatix.BO.SSRFITS)
        End Get
    End Property
End Class

<Table(Name:="dbo.SSRFITS")> _
Partial Public Class SSRFITS
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SUN_DB As String
    <Column(DbType:="NVarChar(60) NOT NULL", IsPrimaryKey:=True)> Public Property ITEM_CODE As String
    <Column(DbType:="NVarChar(60) NOT NULL", IsPrimaryKey:=True)> Public Property RANKING As String
    <Column(DbType:="NVarChar(255)")> Public Property LOOKUP As String
    <Column(DbType:="NVarChar(255)")> Public Property UPDATED As String
    <Column(DbType:="NVarChar(255)")> Public Property DESCRIPTN_1 As String
    <Column(DbType:="NVarChar(255)")> Public Property SUPP_ITEM_CODE As String
    <Column(DbType:="NVarChar(255)")> Public Property LEAD_TIME As String
    <Column(DbType:="Decimal(18,3)")> Public Property PURCH_COST As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property UNIT_PURCH As String
    <Column(DbType:="Decimal(18,3)")> Public Property MIN_QTY As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property WHOLE_UNIT As String
    <Column(DbType:="NVarChar(255)")> Public Property SUPPLIER As String
    <Column(DbType:="NVarChar(255)")> Public Property DESCRIPTN_2 As String
End Class
