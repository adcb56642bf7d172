Imports Csla
Imports Csla.Data

Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace FA
<Serializable()> _
Public Class MD
    Inherits BusinessBase(Of MD)

#Region "Business Rules"

    ''' <summary>
    ''' The UPDATE statements below write the literal 'D' rather than this constant, so changing the
    ''' constant alone does not change what MarkDisposal stores.
    ''' </summary>
    Public Const STR_DisposalMarker As String = "D"

#End Region

#Region "Factory Methods"
#End Region

#Region "Constructor"
#End Region

    Protected Overrides Function GetIdValue() As Object

        ' Every MD instance reports the same fixed id, since the class carries no per-record key.
        Return "FAMD"

    End Function

    ''' <summary>
    ''' This overload marks one asset in the current business entity and returns the row count from
    ''' SQLCommander. A Nothing code becomes an empty string, and quotes are doubled. Unlike the
    ''' list overload, it does not check the ledger.
    ''' </summary>
    Public Shared Function MarkDisposal(ByVal AssetCode As String) As Integer
        Dim T_SQL As String
        Dim RecAffect As Integer
        T_SQL = <script> UPDATE SSRFFVR SET [STATUS] = 'D' WHERE [SUN_DB] = '<%= velvatixContext.CurrentBECode() %>' AND [ASSET_CODE] = '<%= If(AssetCode, "").Replace("'", "''") %>' </script>.Value
        RecAffect = SQLCommander.RunInsertUpdate(T_SQL, "", 0)
        Return RecAffect
    End Function

    Public Shared Function MarkDisposal(ByVal AssetCodes As IEnumerable(Of String)) As Integer
        Dim CurrentLDG As String = velvatixContext.CurrentLDG()

        ' Any ledger other than "A" stops with a business-rule message before any SQL is built.
        If CurrentLDG <> "A" Then
            ExceptionThower.BusinessRuleStop("This function is not relevant to Budget Ledger.")
        End If

        ' Each code is quoted with inner quotes doubled, so {"A1", "O'K"} gives 'A1','O''K'. An
        ' empty sequence gives '', which keeps IN () valid and matches only a blank asset code.
        Dim T_ISList As String = If(AssetCodes.Count <> 0, String.Join(",", AssetCodes.Select(Function(c) "'" & If(c, "").Replace("'", "''") & "'").ToArray), "''")
        Dim T_SQL As String = String.Empty
        Dim RecAffect As Integer

        T_SQL = <script> UPDATE SSRFFVR SET [STATUS] = 'D' WHERE [SUN_DB] = '<%= velvatixContext.CurrentBECode() %>' AND [ASSET_CODE] IN (<%= T_ISList %>) </script>.Value
        RecAffect = SQLCommander.RunInsertUpdate(T_SQL, "", 0)
        Return RecAffect
    End Function

End Class
End Namespace
