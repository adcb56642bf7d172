' Supplies the fixed set of journal-type codes with localized descriptions, plus string constants
' for action names. JrnalTypes builds its list on the first call and returns that same shared
' instance afterwards. Contains and JrnalTypes_Validator both read this list, so a caller that
' modifies the returned list changes what both of them accept.
Imports Csla
Imports Csla.Data
Imports System.data.sqlClient
Imports system.Data
Imports system.ComponentModel

Public Class RE_FixedLists
    Public Const JT_ARJ As String = "ARJ"
    Public Const JT_CRJ As String = "CRJ"
    Public Const JT_DPS As String = "DPS"
    Public Const JT_FOREX As String = "FOREX"
    Public Const JT_GJ As String = "GJ"

    ''' <summary>
    ''' Stays Nothing until JrnalTypes first runs, so Helper.ResStr is called once per description
    ''' and the descriptions keep the text it returned at that time.
    ''' </summary>
    Private Shared _jrnalTypes As List(Of SimpleInfo)

    Public Shared Function JrnalTypes() As List(Of SimpleInfo)
        If _jrnalTypes Is Nothing Then
            _jrnalTypes = New List(Of SimpleInfo)
            _jrnalTypes.Add(New SimpleInfo With {._Code = JT_ARJ, ._LookUp = "", ._Description = Helper.ResStr("Receivable Journal")})
            _jrnalTypes.Add(New SimpleInfo With {._Code = JT_CRJ, ._LookUp = "", ._Description = Helper.ResStr("Cash Received Journal")})
            _jrnalTypes.Add(New SimpleInfo With {._Code = JT_DPS, ._LookUp = "", ._Description = Helper.ResStr("Cash Deposit")})
            _jrnalTypes.Add(New SimpleInfo With {._Code = JT_FOREX, ._LookUp = "", ._Description = Helper.ResStr("Forex difference")})
            _jrnalTypes.Add(New SimpleInfo With {._Code = JT_GJ, ._LookUp = "", ._Description = Helper.ResStr("General Journal")})
        End If

        Return _jrnalTypes
    End Function

    Public Shared Function Contains(ByVal jtype As String) As Boolean
        ' Matches the code as given, without trimming: "GJ " is not found here, although the
        ' validator accepts it after trimming.
        Return JrnalTypes.Where(Function(t) t.Code = jtype).Count > 0
    End Function

    Public Shared Function JrnalTypes_Validator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Reads the property named by the rule through late binding and trims it, so a stored
        ' value of "GJ " passes as "GJ".
        Dim p = CallByName(Target, e.PropertyName, CallType.Get).ToString().Trim()
        Dim query = From info In JrnalTypes Select info.Code
        
        ' On failure the message shows the trimmed value and the rule returns False; the message
        ' template itself goes through Helper.ResStr before formatting.
        If Not query.Contains(p) Then
            e.Description = String.Format(Helper.ResStr("There are no Journal Type {0}"), p)
            Return False
        End If
        Return True
    End Function
End Class

Public Class REAction
    Public Const _Transfer As String = "Transfer"
    Public Const _Suspend As String = "Suspend"
    Public Const _PreviewPlan As String = "PreviewPlan"
    Public Const _PaymentPlan As String = "PaymentPlan"
    Public Const _Transactions As String = "Transactions"
    Public Const _Collect As String = "Collect"
    Public Const _Invoice As String = "Invoice"
    Public Const _Statement As String = "Statement"
    Public Const _ViewPicture As String = "ViewPicture"
    Public Const _AdjustDueDate As String = "AdjustDueDate"
    Public Const _Revaluate As String = "Revaluate"
    Public Const _CancelInvoice As String = "CancelInvoice"
    Public Const _Issue As String = "Issue"
    Public Const _PropertyEvent As String = "PropertyEvent"
End Class
