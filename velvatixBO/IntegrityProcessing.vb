' Rebuilds an entity's stored high-water counters from its data. For each ledger listed for the
' entity, and also for ledgers A and H, it reads the highest journal number from that ledger's
' table and writes it into SALFMSC. It then saves the highest allocation reference through the LD
' business object and writes the highest movement batch number into SMMFMSC. SQL text is built by
' adding strings to an XElement and reading back its Value. Each step catches and logs its own
' errors, so a failing step does not stop the ones after it.
Imports velvatix.Helper
Imports velvatix.BO.LA

Public Class IntegrityProcessing
    Public Shared Sub Process(EntityCode As String)
        Helper.TextLogger.Log("Initialize Data Integrity for {0}", EntityCode)
        'Set Max journal number for each ledger
        For Each Ledger In BDInfoList.GetBDInfoListOfEntity(EntityCode)
            Set_MaxJournalNumber(EntityCode, Ledger.Code)
        Next
        ' A and H are processed on every run, even when they are not among the entity's listed
        ' ledgers.
        Set_MaxJournalNumber(EntityCode, "A")
        Set_MaxJournalNumber(EntityCode, "H")
        Set_MaxAllocationNumber(EntityCode)
        Set_MaxBatchNo(EntityCode)
        ' Flush runs once after all steps, including after any that failed, because each step
        ' handles its own exceptions.
        TextLogger.Flush()
    End Sub

    ''' <summary>
    ''' Keeps only letters, digits and underscores, so a name spliced into a table name cannot add
    ''' other SQL; for example, "AB-1" becomes "AB1".
    ''' </summary>
    Private Shared Function SafeName(value As String) As String
        If value Is Nothing Then Return value
        Return System.Text.RegularExpressions.Regex.Replace(value, "[^A-Za-z0-9_]", "")
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value stays inside its quoted SQL literal; for example, O'K
    ''' becomes O''K.
    ''' </summary>
    Private Shared Function SafeValue(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Private Shared Sub Set_MaxJournalNumber(ByVal Entity As String, Ledger As String)
        Try
            Dim mainScript As XElement = <Script></Script>
            mainScript.Add("SELECT MAX([JRNAL_NO]) FROM SA")
            ' The ledger code becomes part of the table name, with every "A" changed to "L":
            ' ledger A with entity XYZ reads SALFLDGXYZ, and ledger H reads SAHFLDGXYZ.
            mainScript.Add(SafeName(Ledger.Replace("A", "L")))
            mainScript.Add("FLDG")
            mainScript.Add(SafeName(Entity))
            ' Value joins the added pieces with nothing between them, so there are no spaces
            ' inside the table name.
            Dim strSql As String = mainScript.Value
            Dim maxJournalNo As Integer = SQLCommander.GetScalarInteger(strSql, "")

            mainScript = <Script></Script>
            ' Updates the SALFMSC row for this entity and ledger if one exists, and otherwise
            ' inserts one with fixed values in the other columns.
            mainScript.Add(<![CDATA[
IF EXISTS (SELECT [D_BASE] FROM [SALFMSC] WHERE ([D_BASE] = ']]>)
            mainScript.Add(SafeValue(Entity))
            mainScript.Add(<![CDATA[') AND ([A_B] = ']]>)
            mainScript.Add(SafeValue(Ledger))
            mainScript.Add(<![CDATA['))
	BEGIN
		UPDATE    SALFMSC
		SET              HIGH_JRNAL = ']]>)
            ' The number is padded to seven digits, so 42 is stored as '0000042'.
            mainScript.Add(String.Format("{0:0000000}", maxJournalNo))
            mainScript.Add(<![CDATA['
		WHERE     ([D_BASE] =  ']]>)
            mainScript.Add(SafeValue(Entity))
            mainScript.Add(<![CDATA[') AND ([A_B] = ']]>)
            mainScript.Add(SafeValue(Ledger))
            mainScript.Add(<![CDATA[') 
	END
ELSE
	BEGIN
		INSERT INTO [SALFMSC] 
		([D_BASE], [A_B], [HIGH_JRNAL], [HIGH_CLRDN], [VERSION], [LANG_CODE], [FIRST_ROUGH_JNL])
		VALUES
		(']]>)
            mainScript.Add(SafeValue(Entity))
            mainScript.Add(<![CDATA[',']]>)
            mainScript.Add(SafeValue(Ledger))
            mainScript.Add(<![CDATA[',  ']]>)
            mainScript.Add(String.Format("{0:0000000}", maxJournalNo))
            mainScript.Add(<![CDATA[', '00000', '420', '01', '')
	END
]]>)
            strSql = mainScript.Value
            SQLCommander.RunInsertUpdate(strSql, "", 0)
            Helper.TextLogger.Log("Set Max Journal Number for Ledger {0} to {1}", Ledger, maxJournalNo)
        Catch ex As Exception
            ' The exception is logged and not rethrown, so Process continues with the next ledger.
            Helper.TextLogger.Log(ex)
        End Try
    End Sub

    Private Shared Sub Set_MaxAllocationNumber(Entity As String)
        Try
            Dim mainScript As XElement = <Script></Script>
            mainScript.Add(<![CDATA[SELECT MAX([ALLOC_REF]) FROM SALFLDG]]>)
            ' Reads the highest allocation reference from SALFLDG followed by the filtered entity
            ' name.
            mainScript.Add(SafeName(Entity))
            Dim strSql As String = mainScript.Value
            Dim max_alloc_ref As Integer = SQLCommander.GetScalarInteger(strSql, "")
            Dim ldBO = velvatix.BO.LA.LD.GetLD()
            ' The highest reference found is assigned as it stands, and SaveAllocReference then
            ' saves it.
            ldBO.NextAllocationReference = max_alloc_ref
            ldBO.SaveAllocReference()
            Helper.TextLogger.Log("Set Max allocation reference to {0}", max_alloc_ref)
        Catch ex As Exception
            Helper.TextLogger.Log(ex)
        End Try

    End Sub

    ''' <summary>
    ''' This method is public, so it can be called by itself; Process also calls it as its last
    ''' step.
    ''' </summary>
    Public Shared Sub Set_MaxBatchNo(Entity As String)

        Try
            Dim mainScript As XElement = <Script></Script>
            mainScript.Add(<![CDATA[SELECT MAX(BATCH_NO) FROM SMMFMOV]]>)
            mainScript.Add(SafeName(Entity))
            Dim strSql As String = mainScript.Value
            Dim max_batch As Integer = SQLCommander.GetScalarInteger(strSql, "")

            ' This is the same update-or-insert pattern, but SMMFMSC is keyed by entity only.
            mainScript = <Script></Script>
            mainScript.Add(<![CDATA[
IF EXISTS (SELECT [D_BASE] FROM [SMMFMSC] WHERE [D_BASE] = ']]>)
            mainScript.Add(SafeValue(Entity))
            mainScript.Add(<![CDATA[')
BEGIN 
   Update [SMMFMSC] 
   SET  [HIGH_BATCH] = ']]>)
            ' Batch numbers are padded to five digits, so 42 is stored as '00042'.
            mainScript.Add(String.Format("{0:00000}", max_batch))
            mainScript.Add(<![CDATA['
   WHERE ([D_BASE] = ']]>)
            mainScript.Add(SafeValue(Entity))
            mainScript.Add(<![CDATA[')
END 
ELSE
   BEGIN
   INSERT INTO [SMMFMSC]
    ([D_BASE],[VERSION],[HIGH_BATCH],[HIGH_USAGE],[LANGUAGE_CODE] )
   VALUES (']]>)
            mainScript.Add(SafeValue(Entity))
            mainScript.Add(<![CDATA[', 420, ']]>)
            mainScript.Add(String.Format("{0:00000}", max_batch))
            mainScript.Add(<![CDATA[', 00000,'') 
END
]]>)
            strSql = mainScript.Value
            SQLCommander.RunInsertUpdate(strSql, "", 0)
            Helper.TextLogger.Log("Set Max movement batch number for entity {0} to {1}", Entity, max_batch)
        Catch ex As Exception
            Helper.TextLogger.Log(ex)
        End Try
    End Sub
End Class
