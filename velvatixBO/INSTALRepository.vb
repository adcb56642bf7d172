Imports velvatix.Helper

Public Class INSTALRepository
    Implements velvatix.Helper.IRepository
    ''' <summary>
    ''' Every query here uses INS_TB = 'PRT', and SSINSTAL rows are not filtered by any
    ''' business-entity code.
    ''' </summary>
    Private Const _TBL As String = "PRT"
    Public Property ProductCode() As String Implements velvatix.Helper.IRepository.ProductCode
    Public Sub New()
        ' ProductCode starts with a fixed value, and callers can overwrite it because the property
        ' is writable.
        ProductCode = "Lanletec"
    End Sub
    Public Function LoadFromRepository(ByVal key As String, Optional ByVal Decrypt As Boolean = False) As String Implements velvatix.Helper.IRepository.LoadFromRepository
        Dim sqlstr As String = <Script>
SELECT [SUN_DATA] FROM [dbo].[SSINSTAL] WHERE [INS_TB] = '<%= _TBL %>' AND [INS_KEY] = '<%= Replace(key, "'", "''") %>'
</Script>.Value
        ' Single quotes in the key are doubled, and trailing whitespace is removed from the stored
        ' value.
        Return SQLCommander.GetScalarString(sqlstr, "").TrimEnd
    End Function
    Public Sub SaveToRepository(ByVal Key As String, ByVal value As String, Optional ByVal Encrypt As Boolean = False) Implements velvatix.Helper.IRepository.SaveToRepository
        ' This is one batch that updates the row if the key exists and inserts it otherwise, with
        ' quotes doubled in both the key and the value.
        Dim sqlstr As String = <Script>
IF EXISTS(SELECT * FROM [dbo].[SSINSTAL] WHERE [INS_TB] = '<%= _TBL %>' AND [INS_KEY] = '<%= Replace(Key, "'", "''") %>')
BEGIN
	UPDATE [dbo].[SSINSTAL] SET
	    [SUN_DATA] = '<%= Replace(value, "'", "''") %>'
	WHERE [INS_TB] = '<%= _TBL %>' AND [INS_KEY] = '<%= Replace(Key, "'", "''") %>'
END
ELSE
BEGIN
	INSERT INTO [dbo].[SSINSTAL] ([INS_TB],[INS_KEY],[SUN_DATA]) 
    VALUES ('<%= _TBL %>','<%= Replace(Key, "'", "''") %>','<%= Replace(value, "'", "''") %>'
	)
END
</Script>.Value
        SQLCommander.RunInsertUpdate(sqlstr, "", 0)
    End Sub
    Public Function DataExists(ByVal key As String) As Boolean Implements velvatix.Helper.IRepository.DataExists
        Dim sqlstr As String = <Script>
SELECT count(*) FROM [dbo].SSINSTAL WHERE [INS_TB] = '<%= _TBL %>' AND [INS_KEY] = '<%= Replace(key, "'", "''") %>'
</Script>.Value
        ' True when at least one row has this key.
        Return SQLCommander.GetScalarInteger(sqlstr, "") > 0
    End Function
End Class
