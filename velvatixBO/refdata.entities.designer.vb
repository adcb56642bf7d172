Imports System.Data.Linq.Mapping

' Entity classes the REF_DATA, FA and PCM DataContexts name; the tables are in database/schema.sql.
<Table(Name:="dbo.SSINSTAL")> _
Partial Public Class SSINSTAL
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property INS_TB As String
    <Column(DbType:="Char(61) NOT NULL", IsPrimaryKey:=True)> Public Property INS_KEY As String
    <Column(DbType:="Char(960)")> Public Property SUN_DATA As String
End Class

<Table(Name:="dbo.SSRFMSC")> _
Partial Public Class SSRFMSC
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SUN_DB As String
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SUN_TB As String
    <Column(DbType:="Char(10)")> Public Property LOOKUP As String
    <Column(DbType:="Char(8)")> Public Property UPDATED As String
    <Column(DbType:="Char(61) NOT NULL", IsPrimaryKey:=True)> Public Property KEY_FIELDS As String
    <Column(DbType:="NChar(939)")> Public Property SUN_DATA As String
    <Column(DbType:="NVarChar(255)")> Public Property SUN_DES As String
End Class

<Table(Name:="dbo.SSRFFVR")> _
Partial Public Class SSRFFVR
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SUN_DB As String
    <Column(DbType:="Char(10) NOT NULL", IsPrimaryKey:=True)> Public Property ASSET_CODE As String
    <Column(DbType:="Char(10)")> Public Property LOOKUP As String
    <Column(DbType:="Char(8)")> Public Property UPDATED As String
    <Column(DbType:="NChar(25)")> Public Property NAME As String
    <Column(DbType:="Char(1)")> Public Property STATUS As String
    <Column(DbType:="Char(8)")> Public Property START_PERD As String
    <Column(DbType:="Char(8)")> Public Property END_PERD As String
    <Column(DbType:="Char(8)")> Public Property LAST_PERD As String
    <Column(DbType:="Char(8)")> Public Property DISP_PERD As String
    <Column(DbType:="Char(15)")> Public Property BS_AC As String
    <Column(DbType:="Char(15)")> Public Property PL_AC As String
    <Column(DbType:="Char(1)")> Public Property DISPOSED As String
    <Column(DbType:="Char(1)")> Public Property TRANS_PRES As String
    <Column(DbType:="Char(8)")> Public Property LAST_TRANS As String
    <Column(DbType:="Decimal(18,3)")> Public Property BASE_GROSS As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property BASE_DEP As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property BASE_NET As Nullable(Of Decimal)
    <Column(DbType:="Char(1)")> Public Property BASE_METH As String
    <Column(DbType:="Decimal(18,3)")> Public Property BASE_PERC As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property BASE_FINAL As Nullable(Of Decimal)
    <Column(DbType:="Char(5)")> Public Property TABLE_CODE As String
    <Column(DbType:="Char(2)")> Public Property TABLE_COL As String
    <Column(DbType:="Char(5)")> Public Property CONV_CODE As String
    <Column(DbType:="Decimal(18,3)")> Public Property OTHER_GROS As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property OTHER_DEP As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property OTHER_NET As Nullable(Of Decimal)
    <Column(DbType:="Char(1)")> Public Property OTHER_METH As String
    <Column(DbType:="Decimal(18,3)")> Public Property OTHER_PERC As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property OTHER_FINL As Nullable(Of Decimal)
    <Column(DbType:="Char(5)")> Public Property OTHER_CODE As String
    <Column(DbType:="Char(2)")> Public Property OTHER_COL As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F0 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F1 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F2 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F3 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F4 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F5 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F6 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F7 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F8 As String
    <Column(DbType:="Char(15)")> Public Property ANAL_F9 As String
    <Column(DbType:="Char(1)")> Public Property FV_OVER As String
    <Column(DbType:="Int")> Public Property BASE_DAYS_1ST_PD As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property BASE_ACTIVE_DAYS As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property OTHER_DAYS_1ST_PD As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property OTHER_ACTIVE_DAYS As Nullable(Of Integer)
    <Column(DbType:="Decimal(18,3)")> Public Property LAST_DEP_AM As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property LAST_DEP_O_AM As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property BASE_POST_FIN_VAL As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property OTHER_POST_FIN_VAL As Nullable(Of Decimal)
End Class

<Table(Name:="dbo.velvatix_WBI_FORECAST")> _
Partial Public Class velvatix_WBI_FORECAST
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property DTB As String
    <Column(DbType:="Char(3) NOT NULL", IsPrimaryKey:=True)> Public Property SITE As String
    <Column(DbType:="Int NOT NULL", IsPrimaryKey:=True)> Public Property ID As Integer
    <Column(DbType:="NVarChar(255)")> Public Property REC_TYPE As String
    <Column(DbType:="NVarChar(255)")> Public Property WBS_ID As String
    <Column(DbType:="NVarChar(255)")> Public Property REFERENCE_NO As String
    <Column(DbType:="NVarChar(255)")> Public Property DESCRIPTN As String
    <Column(DbType:="NVarChar(255)")> Public Property APPR_STATUS As String
    <Column(DbType:="Int")> Public Property APPR_DATE As Nullable(Of Integer)
    <Column(DbType:="NVarChar(MAX)", UpdateCheck:=UpdateCheck.Never)> Public Property APPR_NOTES As String
    <Column(DbType:="NVarChar(255)")> Public Property APPR_BY As String
    <Column(DbType:="Int")> Public Property EFFECTIVE_DATE As Nullable(Of Integer)
    <Column(DbType:="Int")> Public Property PERIOD As Nullable(Of Integer)
    <Column(DbType:="Decimal(18,3)")> Public Property AMOUNT As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property TRANS_AMOUNT As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property CONV_CODE As String
    <Column(DbType:="Decimal(18,3)")> Public Property CONV_RATE As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property VALUE_1 As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property VALUE_2 As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property VALUE_3 As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property VALUE_4 As Nullable(Of Decimal)
    <Column(DbType:="Decimal(18,3)")> Public Property VALUE_5 As Nullable(Of Decimal)
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B0 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B1 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B2 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B3 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B4 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B5 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B6 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B7 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B8 As String
    <Column(DbType:="NVarChar(255)")> Public Property ANAL_B9 As String
    <Column(DbType:="NVarChar(255)")> Public Property ENTRY_BY As String
    <Column(DbType:="Int")> Public Property ENTRY_DATE As Nullable(Of Integer)
End Class
