' Describes one database table by name and schema, and reads its primary-key and unique-constraint
' columns from INFORMATION_SCHEMA. From that it builds XML schema and source descriptors, and
' T-SQL scripts that create insert, update or insert-or-update stored procedures. The connection
' string is resolved from the connection ID on first use and then cached, and the key-column list
' is cached the same way. Each script generator stops with a business-rule error when no key
' columns are found. The generators combine that key list with the MyColumns column flags.
' GetTableInfos works on its own and lists user tables for any connection ID.
Imports System.Data.SqlClient
Imports velvatix.Helper

Partial Public Class DBTable
    Private _name As String = String.Empty
    Private _conID As String = String.Empty
    ''' <summary>
    ''' An empty schema means the key query uses dbo, and MySourceText adds no schema prefix.
    ''' </summary>
    Private _schema As String = String.Empty


    ''' <summary>
    ''' SimpleInfo.Code becomes both the table name and the base stored-procedure name, and LookUp
    ''' becomes the schema. No connection is opened here.
    ''' </summary>
    Public Sub New(tableinfo As SimpleInfo, pConID As String)
        _name = tableinfo.Code
        _schema = tableinfo.LookUp
        _conID = pConID
        _spName = _name
    End Sub
    ''' <summary>
    ''' Each call builds a new DataDiscovery over the resolved connection string.
    ''' </summary>
    Private Function GetODBCDriverName() As String
        Dim dd As New DataDiscovery(myConnection)
        Return dd.GetODBCDriverName()
    End Function

    Private _myConnection As String = String.Empty
    ''' <summary>
    ''' The connection text is fetched from CONInfo only while the cache is empty. An empty
    ''' connection ID returns an empty string, and an empty lookup result is fetched again on the
    ''' next call.
    ''' </summary>
    Private Function myConnection() As String
        If String.IsNullOrEmpty(_myConnection) AndAlso Not String.IsNullOrEmpty(_conID) Then
            _myConnection = CONInfo.Get_Connection(_conID)
        End If
        Return _myConnection
    End Function


    ''' <summary>
    ''' Stays Nothing until MyPrimaryKeys first runs. After that the list is reused, so later
    ''' database key changes are not seen by this instance.
    ''' </summary>
    Private _pkeys As List(Of String)
    Private _myColumns As List(Of DBColumn)
    ''' <summary>
    ''' Set from the table name in the constructor. It does
    ''' not follow later changes to _name.
    ''' </summary>
    Public _spName As String = _name

    ''' <summary>
    ''' An empty table name caches and returns an empty list without querying, which makes every
    ''' script generator stop.
    ''' </summary>
    Private Function MyPrimaryKeys() As List(Of String)
        If _pkeys Is Nothing Then
            _pkeys = New List(Of String)
            If String.IsNullOrEmpty(_name) Then
                Return _pkeys
            End If

            'Proceed to load the PkColumns
            Dim cmdtext As XElement = <Script>
select kcu.TABLE_SCHEMA, kcu.TABLE_NAME, kcu.CONSTRAINT_NAME, tc.CONSTRAINT_TYPE, kcu.COLUMN_NAME, kcu.ORDINAL_POSITION 
from INFORMATION_SCHEMA.TABLE_CONSTRAINTS as tc 
join INFORMATION_SCHEMA.KEY_COLUMN_USAGE as kcu 
   on kcu.CONSTRAINT_SCHEMA = tc.CONSTRAINT_SCHEMA 
   and kcu.CONSTRAINT_NAME = tc.CONSTRAINT_NAME 
   and kcu.TABLE_SCHEMA = tc.TABLE_SCHEMA 
   and kcu.TABLE_NAME = tc.TABLE_NAME 
   AND kcu.TABLE_NAME = '{@TableName}'	
   AND kcu.TABLE_SCHEMA = '{@TableSchema}'
where tc.CONSTRAINT_TYPE in ( 'PRIMARY KEY', 'UNIQUE' ) 
order by kcu.TABLE_SCHEMA, kcu.TABLE_NAME, tc.CONSTRAINT_TYPE, kcu.CONSTRAINT_NAME, kcu.ORDINAL_POSITION
                                </Script>
            ' The match is on table name and schema (dbo when no schema is known).
            ' UNIQUE constraint columns are included along with primary key columns, and a column
            ' in several constraints appears more than once.
            Dim cmd As String = cmdtext.Value.Trim
            'Append to cmd current table name clause
            cmd = cmd.Replace("{@TableName}", _name.Replace("'", "''"))
            ' Single quotes are doubled in both values, so a name such as O'Hara becomes O''Hara
            ' and stays inside its string literal.
            cmd = cmd.Replace("{@TableSchema}", If(String.IsNullOrEmpty(_schema), "dbo", _schema).Replace("'", "''"))
            Dim dt As DataTable = SQLCommander.Extract(cmd, myConnection, 0)
            If Not dt.Rows Is Nothing Then
                For Each dr As Object In dt.Rows

                    ' One entry is added per row, in the query's order. So for a composite key
                    ' such as (OrderId, LineNo), the columns follow their ordinal position.
                    _pkeys.Add(StrUtilities.DNz(dr("COLUMN_NAME"), String.Empty))
                Next
            End If

        End If

        Return _pkeys

    End Function
    ''' <summary>
    ''' AliasCode defaults to the table name unchanged, keeping spaces, unlike MySourceText.
    ''' </summary>
    Public Function MySchemaText(Optional ByVal AliasCode As String = "") As String
        If String.IsNullOrEmpty(AliasCode) Then
            AliasCode = _name
        End If

        Dim schemahead As XElement = <Schema table=<%= _name %>>
                                         <%= From c As DBColumn In MyColumns Select <row table=<%= AliasCode %> node=<%= c._colName %> name=<%= c._colName.PascalConv %> type=<%= c.SchemaType %> isPK=<%= c.IsPrimaryKey %>/> %>
                                     </Schema>
        ' The Boolean attribute serializes as "true" or "false", and only the false text is
        ' removed from the string. Key columns therefore keep isPK="true" and other rows lose the
        ' attribute, though a stray space stays where it was.
        Return schemahead.ToString.Replace("isPK=""false""", String.Empty)
    End Function
    Public Function MySourceText(Optional ByVal AliasCode As String = "") As String
        If String.IsNullOrEmpty(AliasCode) Then
            ' For example, "Order Details" becomes "Order_Details".
            AliasCode = _name.Replace(" ", "_")
        End If

        Dim sc As String = String.Empty
        ' Only for the DB2 driver with a known schema is the schema prepended with a dot,
        ' unbracketed. Every other case uses the BoxBracket form of the name alone.
        If GetODBCDriverName() = ODBCDrivers.DB2 AndAlso Not String.IsNullOrEmpty(_schema) Then
            sc = String.Format("{0}.{1}", _schema, _name.BoxBracket)
        Else
            sc = _name.BoxBracket
        End If

        Dim schemahead As XElement = <Source>
                                         <row fromcode=<%= AliasCode %> lookup=<%= sc %>/>
                                     </Source>

        Return schemahead.ToString
    End Function

    ''' <summary>
    ''' Lists user tables (sysobjects type 'U') by name. With no connID, the query goes to
    ''' SQLCommander with an empty connection string.
    ''' </summary>
    Public Shared Function GetTableInfos(Optional connID As String = Nothing) As List(Of SimpleInfo)
        Dim l As New List(Of SimpleInfo)
        Dim cmdt As XElement = <Script>SELECT [name] FROM dbo.sysobjects WHERE type = 'U' ORDER BY [name]</Script>
        Dim cmd As String = cmdt.Value.Trim
        If String.IsNullOrEmpty(connID) Then
            Dim dt As DataTable = SQLCommander.Extract(cmd, "", 0)
            For Each r As DataRow In dt.Rows
                l.Add(New SimpleInfo With {._Code = r.Item("name").ToString})
            Next
        Else
            'Else get a user defined DB table
            Dim conText As String = CONInfo.Get_Connection(connID)
            'If this is a ODBC connection use the DataDiscovery Class
            If conText.StartsWith("dsn=", StringComparison.OrdinalIgnoreCase) Then
                Dim DD As New DataDiscovery(conText)
                l = DD.GetUsersTableInfo()

            ElseIf conText.StartsWith("Provider", StringComparison.OrdinalIgnoreCase) OrElse conText.MatchesRegExp("OLEDB", True) Then
                Dim DD As New DataDiscovery(conText)
                l = DD.GetUsersTableInfo()

            Else
                ' Any other connection text is queried directly with the sysobjects script,
                ' filling only the code of each entry.
                Dim dt As DataTable = SQLCommander.Extract(cmd, conText, 0)
                For Each r As DataRow In dt.Rows
                    l.Add(New SimpleInfo With {._Code = r.Item("name").ToString})
                Next
            End If

        End If

        Return l
    End Function
    Private Function MySP_InsertUpdate() As String
        ' The check is case-sensitive, so a name already containing "InsertUpdate" is used as the
        ' procedure name unchanged.
        If _spName.Contains("InsertUpdate") Then
            Return _spName
        End If
        ' Names from _spName unless it already contains "InsertUpdate". For example, "Orders"
        ' becomes "velvatix_Orders_InsertUpdate".
        Return String.Format("velvatix_{0}_InsertUpdate", _spName)
    End Function

    Private Function MySP_Insert() As String
        ' "Insert" also matches a name such as "Orders_InsertUpdate", which is then returned
        ' unchanged.
        If _spName.Contains("Insert") Then
            Return _spName
        End If
        Return String.Format("velvatix_{0}_Insert", _spName)
    End Function
    Private Function MySP_Update() As String
        ' "Update" likewise matches any name containing "InsertUpdate".
        If _spName.Contains("Update") Then
            Return _spName
        End If
        Return String.Format("velvatix_{0}_Update", _spName)
    End Function


    Public Function TableExists() As Boolean
        ' Only the table name is passed, not the schema.
        Return DBO.ObjectExists(_name)

    End Function

    ''' <summary>
    ''' Closing brackets are doubled for the bracketed identifier, and quotes are doubled again
    ''' inside the OBJECT_ID literal. For example, a]b'c becomes a]]b'c in the drop and a]]b''c in
    ''' the lookup. A Nothing name is treated as empty.
    ''' </summary>
    Private Sub DeleteSP(StoredProcedureName As String)
        Dim quotedName As String = If(StoredProcedureName, String.Empty).Replace("]", "]]")
        Dim criptext As XElement = <Install>
IF EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[<%= quotedName.Replace("'", "''") %>]') AND OBJECTPROPERTY(id, N'IsProcedure') = 1)
BEGIN
drop procedure [<%= quotedName %>]
END

                </Install>
        Dim cripto As String = criptext.Value.Trim

        ' The script runs with an empty connection string, not this table's connection.
        SQLCommander.RunInsertUpdate(cripto, "", 0)

    End Sub

#Region "Creation scripts [ InsertUpdate, Insert and Update "
    ''' <summary>
    ''' Builds, but does not run, a procedure that updates the row when the key exists and inserts
    ''' it otherwise. Parameters, insert columns and values cover every column whose type does not
    ''' match "timestamp".
    ''' </summary>
    Public Function Create_InsertUpdateScript() As String
        Dim ins As List(Of DBColumn) = MyColumns.Where(Function(col) col._isPrimaryKey).ToList
        ' SQL Server rejects explicit values for timestamp columns, so those columns are left out
        ' of the parameter, insert and value lists.
        Dim insand As IEnumerable(Of DBColumn) = From col In MyColumns Where Not col._colType.MatchesRegExp("timestamp", True)
        ' The key check uses the INFORMATION_SCHEMA list, while the WHERE clause below is built
        ' from each column's _isPrimaryKey flag.
        If MyPrimaryKeys.Count = 0 Then
            ExceptionThower.BusinessRuleStop("You must define the Primary Key for your table")
        End If
        Dim pkeys As String = String.Join(",", (From k In MyPrimaryKeys Select k.BoxBracket).ToArray)
        Dim inser As String = String.Join("," & Environment.NewLine, (From col In insand Select col._colName.BoxBracket).ToArray)
        Dim inserv As String = String.Join("," & Environment.NewLine, (From col In insand Select col.GetSPVariableScript).ToArray)
        ' Key columns are left out of SET, so the update never changes the row's identity.
        Dim upda As String = String.Join("," & Environment.NewLine, (From col In insand Where Not col._isPrimaryKey Select col.GetUpdatingScript).ToArray)
        Dim spwhere = String.Join(" AND ", (From col In ins Select col.GetUpdatingScript).ToArray)
        Dim valu As String = String.Join("," & Environment.NewLine, (From col In insand Select col.GetSPValues).ToArray)
        ' Closing brackets are doubled for the identifier, and quotes are doubled because the
        ' procedure text sits inside the N'...' literal passed to sp_executesql.
        Dim spname As String = MySP_InsertUpdate().Replace("]", "]]").Replace("'", "''")


        ' CREATE PROCEDURE must start its own batch, so it is wrapped in sp_executesql. The NOT
        ' EXISTS guard means rerunning leaves an existing procedure unchanged until DeleteSP drops
        ' it.
        Dim criptext As XElement = <Install>
IF NOT EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= spname %>]') AND OBJECTPROPERTY(id,N'IsProcedure') = 1)
BEGIN
EXEC dbo.sp_executesql @statement = N'
CREATE PROCEDURE [dbo].[<%= spname %>]
	<%= inserv %>
AS

SET NOCOUNT ON

IF EXISTS(SELECT <%= pkeys %> FROM [dbo].[<%= _name.Replace("]", "]]").Replace("'", "''") %>] WHERE <%= spwhere %>)
BEGIN
	UPDATE [dbo].[<%= _name.Replace("]", "]]").Replace("'", "''") %>] SET
		<%= upda %>
	WHERE <%= spwhere %>
END
ELSE
BEGIN
	INSERT INTO [dbo].[<%= _name.Replace("]", "]]").Replace("'", "''") %>] (
		<%= inser %>
	) VALUES (
		<%= valu %>
	)
END' 
END                </Install>

        ' Value returns the element's text with the embedded values merged in, and Trim removes
        ' the surrounding layout whitespace.
        Return criptext.Value.Trim

    End Function
    ''' <summary>
    ''' Builds a procedure that only inserts every non-timestamp column from its parameters. It
    ''' still requires at least one key column.
    ''' </summary>
    Public Function Create_InsertScript() As String
        Dim ins As List(Of DBColumn) = MyColumns.Where(Function(col) col._isPrimaryKey).ToList
        Dim insand As IEnumerable(Of DBColumn) = From col In MyColumns Where Not col._colType.MatchesRegExp("timestamp", True)
        ' Without key columns, generation stops here even though the insert body has no WHERE
        ' clause.
        If MyPrimaryKeys.Count = 0 Then
            ExceptionThower.BusinessRuleStop("You must define the Primary Key for your table")
        End If
        Dim pkeys As String = String.Join(",", MyPrimaryKeys.ToArray)
        Dim inser As String = String.Join("," & Environment.NewLine, (From col In insand Select col._colName.BoxBracket).ToArray)
        Dim inserv As String = String.Join("," & Environment.NewLine, (From col In insand Select col.GetSPVariableScript).ToArray)
        Dim upda As String = String.Join("," & Environment.NewLine, (From col In insand Where Not MyPrimaryKeys.Contains(col._colName) Select col.GetUpdatingScript).ToArray)
        Dim spwhere = String.Join(" AND ", (From col In ins Select col.GetUpdatingScript).ToArray)
        Dim valu As String = String.Join("," & Environment.NewLine, (From col In insand Select col.GetSPValues).ToArray)
        ' The name is escaped the same way as in Create_InsertUpdateScript, for the bracketed
        ' identifier and the N'...' literal.
        Dim spname As String = MySP_Insert().Replace("]", "]]").Replace("'", "''")


        Dim criptext As XElement = <Install>
        IF NOT EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= spname %>]') AND OBJECTPROPERTY(id,N'IsProcedure') = 1)
        BEGIN
        EXEC dbo.sp_executesql @statement = N'
        CREATE PROCEDURE [dbo].[<%= spname %>]
        	<%= inserv %>
        AS

        SET NOCOUNT ON
        INSERT INTO [dbo].[<%= _name.Replace("]", "]]").Replace("'", "''") %>] (<%= inser %>) 
        VALUES (<%= valu %>)
        ' 
        END                </Install>

        Return criptext.Value.Trim

    End Function
    ''' <summary>
    ''' Builds a procedure that sets every non-key, non-timestamp column. It matches the row with an
    ''' AND of each _isPrimaryKey column's updating expression.
    ''' </summary>
    Public Function Create_UpdateScript() As String
        Dim ins As List(Of DBColumn) = MyColumns.Where(Function(col) col._isPrimaryKey).ToList
        Dim insand As IEnumerable(Of DBColumn) = From col In MyColumns Where Not col._colType.MatchesRegExp("timestamp", True)
        If MyPrimaryKeys.Count = 0 Then
            ExceptionThower.BusinessRuleStop("You must define the Primary Key for your table")
        End If
        Dim pkeys As String = String.Join(",", MyPrimaryKeys.ToArray)
        Dim inser As String = String.Join("," & Environment.NewLine, (From col In insand Select col._colName.BoxBracket).ToArray)
        Dim inserv As String = String.Join("," & Environment.NewLine, (From col In insand Select col.GetSPVariableScript).ToArray)
        ' Key columns are excluded from SET here by the column flag, the same way as in
        ' Create_InsertUpdateScript.
        Dim upda As String = String.Join("," & Environment.NewLine, (From col In insand Where Not col._isPrimaryKey Select col.GetUpdatingScript).ToArray)
        Dim spwhere = String.Join(" AND ", (From col In ins Select col.GetUpdatingScript).ToArray)
        Dim valu As String = String.Join("," & Environment.NewLine, (From col In insand Select col.GetSPValues).ToArray)
        Dim spname As String = MySP_Update().Replace("]", "]]").Replace("'", "''")


        Dim criptext As XElement = <Install>
        IF NOT EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= spname %>]') AND OBJECTPROPERTY(id,N'IsProcedure') = 1)
        BEGIN
        EXEC dbo.sp_executesql @statement = N'
        CREATE PROCEDURE [dbo].[<%= spname %>]
        	<%= inserv %>
        AS

        SET NOCOUNT ON
        UPDATE [dbo].[<%= _name.Replace("]", "]]").Replace("'", "''") %>] SET <%= upda %>
        WHERE <%= spwhere %>
        ' 
        END                </Install>

        ' The text is returned for the caller to run, and nothing is executed here.
        Return criptext.Value.Trim

    End Function
#End Region

End Class
