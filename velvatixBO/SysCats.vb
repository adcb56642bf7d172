' Names the category codes used as keys elsewhere, each a public string constant. GetMyCons lists
' the constant names and GetMyValues their string values, both found by reflection. Each list is
' built on first call, kept in a shared field and reused after that.
Option Strict Off

Public Class SysCats
    Public Const Market As String = "MARKET"
    Public Const PriceType As String = "PRICE_TYPE"
    Public Const PropertyType As String = "PRO_TYPE"
    Public Const PropertyLocation As String = "PRO_LOC"
    Public Const PropertyStatus As String = "PRO_STATUS"
    Public Const PropertyAge As String = "PRO_AGE"
    Public Const SaleMethod As String = "SALE_METH"
    Public Const Branch As String = "BRANCH"
    Public Const Features As String = "FEATURES"
    Public Const Inclusions As String = "INCLUSIONS"
    Public Const Services As String = "SERVICES"
    Public Const RejectCode As String = "REJECT_COD"

    Public Const UnitCode As String = "UNIT_CODE"
    Public Const National As String = "NATIONAL"
    Public Const LocationType As String = "LOC_TYPE"
    Public Const LocationStatus As String = "LOC_STATUS"
    Public Const EventClosingType As String = "EV_CL_TYPE"
    Public Const ContactType As String = "CONT_TYPE"
    Public Const PayMethod As String = "PAY_METHOD"
    Public Const VatRate As String = "VAT_RATE"
    Public Const WFTags As String = "WF_TAGS"
    Public Const WBSStatus As String = "WBS_STAT"
    ''' <summary>
    ''' Stays Nothing until GetMyCons first runs.
    ''' </summary>
    Private Shared _theConst As System.Collections.Generic.List(Of String) = Nothing
    Private Shared _theValues As System.Collections.Generic.List(Of String) = Nothing

    Public Shared Function GetMyCons() As System.Collections.Generic.List(Of String)
        If _theConst Is Nothing Then
            Dim me_type As Type = GetType(SysCats)
            ' IsLiteral with IsPublic picks only the public Const fields, so the two shared list
            ' fields are skipped.
            _theConst = (From finfo In me_type.GetFields Where finfo.IsLiteral AndAlso finfo.IsPublic Select finfo.Name).ToList
        End If
        Return _theConst
    End Function

    Public Shared Function GetMyValues() As System.Collections.Generic.List(Of String)
        If _theValues Is Nothing Then
            Dim me_type As Type = GetType(SysCats)
            ' For constants the instance passed to GetValue is ignored, so any SysCats object
            ' works; Market yields "MARKET".
            Dim mySetCat As New SysCats
            ' The names and values come from separate GetFields calls; pairing them by index
            ' relies on both calls returning fields in the same order.
            _theValues = (From finfo In me_type.GetFields Where finfo.IsLiteral AndAlso finfo.IsPublic Select constValue = finfo.GetValue(mySetCat).ToString).ToList
        End If
        Return _theValues
    End Function
End Class
