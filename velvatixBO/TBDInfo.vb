' Describes one user-defined table and manages its physical SQL Server table, its three stored
' procedures and a QDA schema built from it, using the column definitions that TBCInfoList returns
' for this TbdCode. Instances are built from a velvatix_RFMSC record or as empty placeholders.
' Every physical name comes from MyTable and the MySP_ functions, which read the current context's
' BE code at call time, so one instance addresses different objects as the context changes. Import
' clones the cached item, sets the mode and start fields from a dictionary, numbers auto-key rows,
' then calls CheckData and ReadDataTable. Mapping and InsertUpdateRow copy source rows by matching
' the PascalConv form of each column name.
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports velvatix.BO.HeaderFooter

<Serializable()> _
Partial Public Class TBDInfo
Inherits Csla.ReadOnlyBase(Of TBDInfo)
   Implements IComparable
   Implements velvatix.Helper.IInfo


   ''' <summary>
   ''' All four fields default to empty strings, so EmptyTBDInfo can set only the code; _tbdCode is
   ''' also the identity used by GetIdValue, Code and CompareTo.
   ''' </summary>
   Private _tbdCode As String = String.Empty
   Private _tableName As String = String.Empty
   Private _dag As String = String.Empty
Private _suspend as String = String.Empty

Public ReadOnly Property TbdCode() As String 
	Get
		Return _tbdCode
	End Get
End Property

Public ReadOnly Property TableName() As String 
	Get
		Return _tableName
	End Get
End Property

Public ReadOnly Property Dag() As String 
	Get
		Return _dag
	End Get
End Property

Public ReadOnly Property Suspend() As String 
	Get
		Return _suspend
	End Get
End Property

''' <summary>
''' CSLA uses this value for equality and hashing, so two instances with the same code are treated
''' as the same object.
''' </summary>
Protected Overrides Function GetIdValue() As Object
	Return _tbdCode
End Function

''' <summary>
''' The argument goes through ToString, so a plain code string can be passed; both sides are
''' trimmed, so " A" and "A " compare equal and return 0, and a Nothing argument throws on ToString.
''' </summary>
Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
	Dim CompObj As String = IDObject.ToString()
	Dim CompObjByTrim As String = CompObj.Trim()
	If Me._tbdCode.Trim() < CompObjByTrim Then Return -1
	If Me._tbdCode.Trim() > CompObjByTrim Then Return 1
	Return 0
End Function


Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
	Get
		Return _tbdCode
	End Get
End Property

''' <summary>
''' LookUp always returns an empty string, and Description returns the table name, so IInfo
''' consumers show the table name as the text for the code.
''' </summary>
Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
	Get
		Return String.Empty
	End Get
End Property

Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
	Get
		Return _tableName
	End Get
End Property

''' <summary>
''' Calls the shared list cache, so the effect reaches every TBDInfo the list serves and not just
''' this instance.
''' </summary>
Public Sub InvalidateCache()
	TBDInfoList.InvalidateCache()
End Sub


   Friend Shared Function GetTBDInfo(ByVal dr As velvatix_RFMSC) As TBDInfo
       Return New TBDInfo(dr)
   End Function

   ''' <summary>
   ''' Builds a placeholder through the private constructor; only the code is set, and TableName,
   ''' Dag and Suspend stay empty.
   ''' </summary>
   Public Shared Function EmptyTBDInfo(Optional ByVal pTbdCode As String = "") As TBDInfo
       Dim item As New TBDInfo()
       With item
           ._tbdCode = pTbdCode
       End With

       Return item
   End Function


   ''' <summary>
   ''' The code is cut from KEY_FIELDS, and the other three values from the trimmed PSM_DATA, by
   ''' field name through ClassSchema(Of TBD); TrimEnd removes trailing padding but keeps leading
   ''' spaces.
   ''' </summary>
   Private Sub New(ByVal _TBD As velvatix_RFMSC)

       Me._tbdCode = ClassSchema(Of TBD).GetSubData("_tbdCode", _TBD.KEY_FIELDS).TrimEnd()

       Dim TBDData As String = _TBD.PSM_DATA.Trim()

       Me._tableName = ClassSchema(Of TBD).GetSubData("_tableName", TBDData).TrimEnd()

	Me._dag = ClassSchema(Of TBD).GetSubData("_dag", TBDData).TrimEnd()

	Me._suspend = ClassSchema(Of TBD).GetSubData("_suspend",TBDData).TrimEnd()

   End Sub

   Private Sub New()
       ' require use of factory method 
   End Sub

#Region " columns"

   ''' <summary>
   ''' Queries TBCInfoList again on each call; the order of this list sets the column order in
   ''' CREATE TABLE and in the procedure parameter lists.
   ''' </summary>
   Private Function GetColumns() As List(Of TBCInfo)
       Return TBCInfoList.GetTBCInfoListByTableCode(Me.TbdCode).ToList
   End Function

   Private Function GetPKColumns() As List(Of TBCInfo)
       Return GetColumns().Where(Function(col) col.IsPk).ToList
   End Function
#End Region

#Region " Dtabase operations"

   Public Function MyTable() As String
       ' The physical name includes the current BE code, so the same TbdCode maps to a separate
       ' table per context, e.g. velvatix_TB_01_X for BE "01" and code "X".
       Return String.Format("velvatix_TB_{0}_{1}", velvatixContext.CurrentBECode, Me.TbdCode)
   End Function

   ''' <summary>
   ''' Procedure names follow the MyTable pattern with a suffix, e.g. velvatix_SP_01_X_InsertUpdate
   ''' for BE "01" and code "X".
   ''' </summary>
   Public Function MySP_InsertUpdate() As String
       Return String.Format("velvatix_SP_{0}_{1}_InsertUpdate", velvatixContext.CurrentBECode, Me.TbdCode)
   End Function

   Public Function MySP_Insert() As String
       Return String.Format("velvatix_SP_{0}_{1}_Insert", velvatixContext.CurrentBECode, Me.TbdCode)
   End Function

   Public Function MySP_Update() As String
       Return String.Format("velvatix_SP_{0}_{1}_Update", velvatixContext.CurrentBECode, Me.TbdCode)
   End Function

   Public Function TableExists() As Boolean
       Return DBO.ObjectExists(MyTable)
   End Function

   ''' <summary>
   ''' Returns True when COUNT(*) on the current context's table is at least one.
   ''' </summary>
   Public Function TableHasData() As Boolean
       Dim tableName = MyTable()
	Return SQLCommander.GetScalarInteger( $"SELECT COUNT(*) FROM [dbo].[{ tableName }]", "" ) > 0
   End Function


   ''' <summary>
   ''' Reports an existing table and a table with no key columns through BusinessRuleStop; otherwise
   ''' it logs before and after running the CREATE script.
   ''' </summary>
   Public Function CreateTable() As Integer
       Dim tableName = MyTable()
       If Not TableExists() Then
           TextLogger.Log(SatResourceProxy.ResStr("Installing {0} "), tableName)
           Dim ls = GetColumns().Where(Function(col) col.IsPk).ToList()
           ' The PRIMARY KEY clause below needs at least one column, so a table without key
           ' columns is sent to BusinessRuleStop first.
           If ls.Count = 0 Then
               ExceptionThower.BusinessRuleStop("You must define the Primary Key for your table")
           End If
           ' Each key column is listed ascending, e.g. "Code ASC,Line ASC" for two key columns.
           Dim pk = String.Join(",", ls.ToArray().Select(Function(col) col.ColName() & " ASC"))
           ' The trailing comma lets the CONSTRAINT clause follow the last column script directly
           ' in the template.
           Dim columns = String.Join(",", GetColumns().ToArray().Select(Function(col) col.GetColumnScript())) & ","
           Dim xsql = <Install>
IF NOT EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= tableName %>]') AND OBJECTPROPERTY(id, N'IsUserTable') = 1)
BEGIN
CREATE TABLE [dbo].[<%= tableName %>](
	<%= columns %> 
   
 CONSTRAINT [PK_<%= tableName %>] PRIMARY KEY CLUSTERED 
(
	<%= pk %> 
) ON [PRIMARY]
) ON [PRIMARY]
END
                       </Install>.Value.Trim()

           ' The script checks sysobjects again, so running it against a table that already exists
           ' changes nothing.
           SQLCommander.RunInsertUpdate( xsql, "", 0 )
           TextLogger.Log(SatResourceProxy.ResStr("{0} has been install successfully"), tableName)
       Else
           ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Table {0} already exists"), tableName)
       End If

   End Function

   ''' <summary>
   ''' Drops only the physical table, guarded by an existence check, so calling it when the table is
   ''' missing does nothing; the procedures are left in place.
   ''' </summary>
   Public Sub DeleteTable()
       Dim tableName = MyTable()
       Dim xsql = <Install>
IF EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= tableName %>]') AND OBJECTPROPERTY(id, N'IsUserTable') = 1)
BEGIN
DROP TABLE [dbo].[<%= tableName %>]
END
                       </Install>.Value.Trim()

       SQLCommander.RunInsertUpdate( xsql, "", 0 )

   End Sub

   ''' <summary>
   ''' The three guarded drops sit in one script separated by GO_Splitter lines, and each drop runs
   ''' only if that procedure exists.
   ''' </summary>
   Private Sub DeleteSP()
       Dim xsql = <Install>
IF EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= MySP_InsertUpdate %>]') AND OBJECTPROPERTY(id, N'IsProcedure') = 1)
BEGIN
drop procedure [dbo].[<%= MySP_InsertUpdate %>]
END

GO_Splitter

IF EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= MySP_Insert %>]') AND OBJECTPROPERTY(id, N'IsProcedure') = 1)
BEGIN
drop procedure [dbo].[<%= MySP_Insert %>]
END

GO_Splitter

IF EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= MySP_Update %>]') AND OBJECTPROPERTY(id, N'IsProcedure') = 1)
BEGIN
drop procedure [dbo].[<%= MySP_Update %>]
END

                       </Install>.Value.Trim()

       SQLCommander.RunInsertUpdate( xsql, "", 0 )

   End Sub

   ''' <summary>
   ''' Writes every row to the file as XML; the element name is the physical table name, and because
   ''' each column maps as an attribute, each row becomes one element with one attribute per column.
   ''' Returns the number of rows written.
   ''' </summary>
   Public Function BackupTableTable(ByVal Filename As String) As Integer
       Dim TableName = MyTable()
       Dim xsql = <select>SELECT * FROM [dbo].[<%= TableName %>]</select>.Value.Trim()

       Dim dta As DataTable = SQLCommander.Extract(xsql, "", 0)

       dta.TableName = TableName

       For Each xcol As DataColumn In dta.Columns
           xcol.ColumnMapping = MappingType.Attribute
       Next

       dta.WriteXml(Filename)

       Return dta.Rows.Count
   End Function

   ''' <summary>
   ''' Drops all three procedures first, so the existence checks that follow normally pass and each
   ''' procedure is rebuilt from the current column definitions.
   ''' </summary>
   Public Sub CreateSP()

	DeleteSP()

	Dim tableName = MyTable()

	Dim pkc = GetColumns.Where(Function(col) col.IsPk).ToList()

	If pkc.Count = 0 Then
		ExceptionThower.BusinessRuleStop("You must define the Primary Key for your table")
	End If

	' The key column names are kept so that sUpdate can leave key columns out of the SET list.
	Dim pkn = pkc.ToArray().Select(Function(col) col.ColName).ToArray()

	Dim pk = String.Join(",", pkn)

	Dim columns = String.Join(",", GetColumns().ToArray().Select(Function(col) col.ColName))
	Dim sVariable = String.Join(",", GetColumns().ToArray().Select(Function(col) col.GetSPVariableScript))
	' Non-key columns form the SET list, while Condition joins the key columns' GetUpdatingScript
	' output with AND, so both come from the same per-column script.
	Dim sUpdate = String.Join(",", GetColumns.Where(Function(col) Not pkn.Contains(col.ColName)).Select(Function(col) col.GetUpdatingScript()))


	Dim Condition = String.Join(" AND ", pkc.Select(Function(col) col.GetUpdatingScript()))
	Dim vColumns = String.Join(",", GetColumns().ToArray().Select(Function(col) col.GetSPValues))

	If Not DBO.SPExists(MySP_InsertUpdate) Then
		' CREATE PROCEDURE has to be the first statement in its batch, so the body is passed to
		' sp_executesql as an N'' literal so that it can sit inside the IF guard; the procedure
		' updates when a row matching the key exists and inserts otherwise.
		Dim xsql = <Install>
IF NOT EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= MySP_InsertUpdate %>]') AND OBJECTPROPERTY(id,N'IsProcedure') = 1)
BEGIN
EXEC dbo.sp_executesql @statement = N'
CREATE PROCEDURE [dbo].[<%= MySP_InsertUpdate %>]
	<%= sVariable %>
AS

SET NOCOUNT ON

IF EXISTS(SELECT <%= pk %> FROM [dbo].[<%= tableName %>] WHERE <%= Condition %>)
BEGIN
	UPDATE [dbo].[<%= tableName %>] SET
		<%= sUpdate %>
	WHERE <%= Condition %>
END
ELSE
BEGIN
	INSERT INTO [dbo].[<%= tableName %>] (
		<%= columns %>
	) VALUES (
		<%= vColumns %>
	)
END' 
END
                       </Install>.Value.Trim()

		SQLCommander.RunInsertUpdate(xsql, "", 0)

		TextLogger.Log(SatResourceProxy.ResStr("{0} has been install successfully"), MySP_InsertUpdate())
	End If

	' Uses the same parameter list as the combined procedure, so callers can switch between the
	' three procedures without changing parameters.
	If Not DBO.SPExists(MySP_Insert()) Then
		Dim xsql = <Install>
IF NOT EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= MySP_Insert %>]') AND OBJECTPROPERTY(id,N'IsProcedure') = 1)
BEGIN
EXEC dbo.sp_executesql @statement = N'
CREATE PROCEDURE [dbo].[<%= MySP_Insert %>]
	<%= sVariable %>
AS

SET NOCOUNT ON
INSERT INTO [dbo].[<%= tableName %>] (<%= columns %>) 
VALUES (<%= vColumns %>)
' 
END
                       </Install>.Value.Trim()

		SQLCommander.RunInsertUpdate(xsql, "", 0)

		TextLogger.Log(SatResourceProxy.ResStr("{0} has been install successfully"), MySP_Insert())
	End If


	' Updates only the non-key columns of the row matched by Condition; if no row matches, nothing
	' is inserted.
	If Not DBO.SPExists(MySP_Update()) Then
		Dim xsql = <Install>
IF NOT EXISTS (SELECT * FROM dbo.sysobjects WHERE id = OBJECT_ID(N'[dbo].[<%= MySP_Update %>]') AND OBJECTPROPERTY(id,N'IsProcedure') = 1)
BEGIN
EXEC dbo.sp_executesql @statement = N'
CREATE PROCEDURE [dbo].[<%= MySP_Update %>]
	<%= sVariable %>
AS

SET NOCOUNT ON
UPDATE [dbo].[<%= tableName %>] SET <%= sUpdate %>
WHERE <%= Condition %>
' 
END
                      </Install>.Value.Trim()

		SQLCommander.RunInsertUpdate(xsql, "", 0)

		TextLogger.Log(SatResourceProxy.ResStr("{0} has been install successfully"), MySP_Update)
	End If

	' Flushes after all three checks, so the messages logged above are written out together.
	TextLogger.Flush()

   End Sub

   ''' <summary>
   ''' The schema name is "TB_" plus the code, with no BE code, while FromText points its lookup at
   ''' MyTable, which does include the current BE code; nothing is built if the schema already
   ''' exists.
   ''' </summary>
   Public Sub BuildQDADD()
       Dim schemaName As String = "TB_" & Me.TbdCode
       If Not QDA.Exists(schemaName) Then
           Dim fit As QDAFields = New QDAFields()
           Dim fs As QDAField
           Dim tbc As TBCInfo
           For Each tbc In GetColumns()
               fs = New QDAField(schemaName)
               fs.Node = tbc.ColName
               fs.Name = tbc.Description
               ' The tests are case-insensitive and the first match wins, e.g. "Numeric" gives
               ' "N"; an empty type matches "^$" and gives "uni", and a type that matches none
               ' leaves fs.Type unset.
               If tbc.ColType.MatchesRegExp("String|Text|^$", True) Then
                   fs.Type = "uni"
               ElseIf tbc.ColType.MatchesRegExp("Decimal|Numeric", True) Then
                   fs.Type = "N"
               ElseIf tbc.ColType.MatchesRegExp("Integer", True) Then
                   fs.Type = "N1"
               ElseIf tbc.ColType.MatchesRegExp("Sdate", True) Then
                   fs.Type = "SD"
               ElseIf tbc.ColType.MatchesRegExp("SPeriod", True) Then
                   fs.Type = "SP"
               ElseIf tbc.ColType.MatchesRegExp("STime", True) Then
                   fs.Type = "ST"
               ElseIf tbc.ColType.MatchesRegExp("Datetime", True) Then
                   fs.Type = "Date"
               End If
               fit.Add(fs)

           Next
           Dim item As QDA = QDA.NewQDA(schemaName)
           item.Descriptn = Me.Description
           item.FieldText = fit.BuildXML().ToString()
           item.FromText = <VELVATIX_SCHEMA><row fromcode=<%= schemaName %> lookup=<%= Me.MyTable %>/></VELVATIX_SCHEMA>.ToString
           item.Save()

       End If

   End Sub
#End Region

#Region " Entry Data"

   ''' <summary>
   ''' Import sets these public fields: _mode holds the letters i and u, _start holds the first auto
   ''' number, and _insert and _update are copied from the mode after numbering.
   ''' </summary>
   Public _mode As String = "iu"
   Public _start As String
   Public _insert As Boolean = True
   Public _update As Boolean = True

   ''' <summary>
   ''' True when the mode contains "i" anywhere, ignoring case, so "iu" and "I" allow inserts and
   ''' "u" does not; CanUpdate tests for "u" the same way.
   ''' </summary>
   Public Function CanInsert() As Boolean
       Return _mode.MatchesRegExp("i", True)
   End Function

   Public Function CanUpdate() As Boolean
       Return _mode.MatchesRegExp("u", True)
   End Function


   ''' <summary>
   ''' Numbers only the first AutoPk column, whose Size sets both the padding width and the length
   ''' filter in GetCurrentMaxId. With Size 4 and a start of "5", current begins as "0005". In
   ''' update-only mode no rows are changed.
   ''' </summary>
   Private Sub FillAutoIndex(ByVal pTable As DataTable)
       If pTable Is Nothing Then Exit Sub
       Dim ls = Me.GetColumns.Where(Function(col) col.AutoPk).Select(Function(xcol) xcol)
       If ls.Count = 0 Then Exit Sub

       Dim colName = ls(0).ColName
       Dim sIncrement = ls(0).Size
       Dim startFromMax As Boolean = String.IsNullOrEmpty(_start)
       ' With no start given, the current maximum is read from the table and stored in _start on
       ' this item.
       If startFromMax Then _start = GetCurrentMaxId(colName, sIncrement)
       Dim current = _start.PadLeft(ls(0).Size, "0"c)

       If CanInsert() Then
           If Not CanUpdate Then

               ' In insert-only mode every row is renumbered, and the first row receives the
               ' padded start value itself when one was given.
               If startFromMax Then current = StrUtilities.GuessNextString(current)
               For Each row As DataRow In pTable.Rows
                   row(colName) = current
                   current = StrUtilities.GuessNextString(current)
               Next

           Else

               For Each row As DataRow In pTable.Rows
                   ' A key that is empty or converts to 0 counts as missing; only those rows get
                   ' the next value, and the value is advanced before it is assigned.
                   If StrUtilities.DNz(row(colName).ToString, 0).ToInteger = 0 Then
                       current = StrUtilities.GuessNextString(current)
                       row(colName) = current
                   End If
               Next

           End If
       End If
   End Sub

   ''' <summary>
   ''' The column is found by its raw name or its PascalConv form. Numeric-like types take a plain
   ''' MAX. Text keys are limited to values exactly size characters long, because as strings "999"
   ''' sorts above "0012"; with size 4 only "0012" is considered.
   ''' </summary>
   Private Function GetCurrentMaxId(ByVal colName As String, ByVal size As Integer) As String
       Dim ls = Me.GetColumns.Where(Function(col) col.ColName = colName OrElse col.ColName.PascalConv = colName)
	Dim returnValue as string = String.Empty
	if ls.Count > 0 then
		if ls(0).ColType.MatchesRegExp("Decimal|Numeric|Integer|SPeriod|Sdate", True) Then
			returnValue = $"SELECT MAX({colName}) FROM {MyTable}"
		else
			returnValue = $"SELECT MAX({colName}) FROM {MyTable} WHERE LEN({colName})={size}"
		end if
	else
		returnValue = String.Empty
	end if
	return SQLCommander.GetScalarString(returnValue, "")
End Function

   Private Sub InsertUpdateRow(ByVal sourceRow As DataRow, ByVal SourceCols As Dictionary(Of String, Integer), ByVal table As DataTable)
	
       Dim ls As List(Of TBCInfo) = Me.GetColumns.Where(Function(col) col.IsPk).ToList()

       Dim wh = String.Join(" AND ", ls.ToArray.Select(Function(col) col.GetUpdatingScript))

	Dim selectCmd As String = $"SELECT * FROM {MyTable} WHERE {wh}"

	Dim item As Object

	For Each col As TBCInfo In ls
		If SourceCols.ContainsKey(col.ColName.PascalConv) Then
			item = sourceRow(SourceCols(col.ColName.PascalConv))
			If col.ColType.MatchesRegExp("Decimal|Numeric|Integer|SPeriod|Sdate", True) Then
				' Numeric-like keys default to 0 and text keys are trimmed; both are wrapped in
				' quotes.
				item = String.Format("'{0}'", StrUtilities.DNz(item, 0).Replace("'", "''"))
			Else
				item = String.Format("'{0}'", StrUtilities.DNz(item, String.Empty).Trim.Replace("'", "''"))
			End If

			selectCmd = selectCmd.Replace("@" & col.ColName, CStr(item))

		End If
	Next

	Dim tbl = SQLCommander.Extract(selectCmd, "", 0)

	Dim row As DataRow

	If tbl.Rows.Count > 0 Then
		row = tbl.Rows(0)
		row.SetModified()
		Me.Mapping(sourceRow, row, SourceCols)
	Else
		row = tbl.NewRow
		Me.Mapping(sourceRow, row, SourceCols)
	End If


	table.Rows.Add(row.ItemArray)

End Sub

   ''' <summary>
   ''' Returns the columns that carry a Regex or a non-empty LookUp.
   ''' </summary>
   Private Function MyColumnValidators() As List(Of TBCInfo)
       Return TBCInfoList.GetTBCInfoListByTableCode(Me.TbdCode).Where(Function(xcolumn) xcolumn.Regex IsNot Nothing OrElse Not String.IsNullOrEmpty( xcolumn.LookUp)).ToList()
   End Function

''' <summary>
''' Fills each target column by its type, with the first matching type winning. A column absent from
''' the source gets a default ("", 0, "0" or "1900-01-01") only when the target is not Modified, so
''' values on an existing row survive.
''' </summary>
Private Sub Mapping(ByVal source As DataRow, ByVal target As DataRow, ByVal SourceColumns As Dictionary(Of String, Integer))

	For Each col As TBCInfo In Me.GetColumns()
		Dim name As String = col.ColName
		Dim colName As String = name.PascalConv()

		If col.ColType.MatchesRegExp("String|Text|Lookup|Description|^$", True) Then
			If SourceColumns.ContainsKey(colName) Then

				Dim value As String = StrUtilities.DNz(source(SourceColumns(colName)), String.Empty)
				' Truncates to the column size, e.g. "ABCDE" becomes "ABC" for Size 3; because "."
				' does not match a newline, the value also stops at its first line break.
				target.SetField(col.ColName, (System.Text.RegularExpressions.Regex.Match(value, "^.{0," & col.Size & "}").Value))
			Else
				If target.RowState <> DataRowState.Modified Then
					target.SetField(col.ColName, String.Empty)
				End If
			End If
		ElseIf col.ColType.MatchesRegExp("Decimal|Numeric", True) Then
			If SourceColumns.ContainsKey(colName) Then
				target.SetField(col.ColName, StrUtilities.DNz(source(SourceColumns(colName)), 0).ToDecimal)
			Else
				If target.RowState <> DataRowState.Modified Then
					target.SetField(col.ColName, 0D)
				End If
			End If
		ElseIf col.ColType.MatchesRegExp("Integer", True) Then
			If SourceColumns.ContainsKey(colName) Then
				target.SetField(col.ColName, StrUtilities.DNz(source(SourceColumns(colName)), 0).ToInteger)
			Else
				If target.RowState <> DataRowState.Modified Then
					target.SetField(col.ColName, 0)
				End If
			End If
		ElseIf col.ColType.MatchesRegExp("Sdate", True) Then
			If SourceColumns.ContainsKey(colName) Then
				Dim xdate As New SmartDate(StrUtilities.DNz(source(SourceColumns(colName)), String.Empty))
				target.SetField(col.ColName, xdate.DBValue.ToString())
			Else
				If target.RowState <> DataRowState.Modified Then
					target.SetField(col.ColName, "0")
				End If
			End If
		ElseIf col.ColType.MatchesRegExp("SPeriod", True) Then
			If SourceColumns.ContainsKey(colName) Then
				Dim xPeriod As New SmartPeriod(StrUtilities.DNz(source(SourceColumns(colName)), String.Empty))
				target.SetField(col.ColName, xPeriod.DBValue.ToString())
			Else
				If target.RowState <> DataRowState.Modified Then
					target.SetField(col.ColName, "0")
				End If
			End If
		ElseIf col.ColType.MatchesRegExp("STime", True) Then
			If SourceColumns.ContainsKey(colName) Then
				Dim xTime As New SmartTime(StrUtilities.DNz(source(SourceColumns(colName)), String.Empty))
				target.SetField(col.ColName, xTime.DBValue.ToString())
			Else
				If target.RowState <> DataRowState.Modified Then
					target.SetField(col.ColName, "0")
				End If
			End If
		ElseIf col.ColType.MatchesRegExp("Datetime", True) Then
			If SourceColumns.ContainsKey(colName) Then
				Dim xDate As New SmartDate(StrUtilities.DNz(source(SourceColumns(colName)), String.Empty))
				' Datetime columns are stored as yyyy-MM-dd text.
				target.SetField(col.ColName, xDate.ToString("yyyy-MM-dd"))
			Else
				If target.RowState <> DataRowState.Modified Then
					target.SetField(col.ColName, "1900-01-01")
				End If
			End If
		ElseIf SourceColumns.ContainsKey(colName) Then
			target.SetField(col.ColName, StrUtilities.DNz(source(SourceColumns(colName)), String.Empty))
		Else
			If target.RowState <> DataRowState.Modified Then
				target.SetField(col.ColName, String.Empty)
			End If
		End If
	Next
End Sub

''' <summary>
''' Clones the cached item so the mode and start set here never reach the cached instance.
''' FillAutoIndex runs before CheckData and ReadDataTable, so those two receive rows that already
''' carry their generated keys. A mode that contains neither i nor u permits neither inserts nor
''' updates.
''' </summary>
Public Shared Function [Import](ByVal TableCode As String, ByVal data As DataTable, ByVal dic As Dictionary(Of String, String)) As Integer

	Dim item As TBDInfo = TBDInfoList.GetTBDInfo(TableCode).Clone()

	' Get the operation mode for the item
	' modes are: i: insert only
	' 			 u: update only
	'   		 iu: insert and update
	' when omitted iu is the default

	If dic.ContainsKey("mode") Then
		item._mode = dic("mode")
	Else
		item._mode = "iu"
	End If

	If dic.ContainsKey("start") Then
		item._start = dic("start")
	Else
		item._start = String.Empty
	End If

	item.FillAutoIndex(data) ' Fill AutoIncrement 

	item._insert = item.CanInsert
	item._update = item.CanUpdate


	item.CheckData(data)


	Dim itemCount As Integer

	' Returns the count produced by ReadDataTable.
	itemCount = item.ReadDataTable(data)

	Return itemCount

End Function

#End Region

End Class
