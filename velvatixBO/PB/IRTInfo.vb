Imports Csla
Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace PB
''' <summary>An item template (velvatix_RFMSC row with VELVATIX_TB "IRT"): the values a new item
''' (IR.NewIR) starts with, kept as IRT stores them, as attributes of the PSM_DATA element named
''' after IRT's fields.</summary>
<Serializable()> _
Public Class IRTInfo
    Inherits ReadOnlyBase(Of IRTInfo)

    ''' <summary>
    ''' Template key, taken trimmed from the row's KEY_FIELDS; GetIdValue returns it, and
    ''' IRTInfoList.ContainsCode matches on it.
    ''' </summary>
    Private _itemTemplate As String = String.Empty
    ''' <summary>
    ''' Trimmed LOOKUP column; a null column becomes empty.
    ''' </summary>
    Private _lookup As String = String.Empty
    ''' <summary>
    ''' Maps attribute local name to trimmed value. GetIRTInfo fills it once and the properties only
    ''' read it. Keys carry the leading underscore, e.g. "_descriptn", which is why every property
    ''' passes such a name. If two attributes share a local name in different namespaces, the later
    ''' one wins because the indexer overwrites.
    ''' </summary>
    Private ReadOnly _data As New Dictionary(Of String, String)

    ''' <summary>
    ''' Returns String.Empty for a field the template does not carry, so the string properties never
    ''' return Nothing and ItemCodeFormat can call Replace directly.
    ''' </summary>
    Private Function Attr(ByVal field As String) As String
        Dim v As String = Nothing
        Return If(_data.TryGetValue(field, v), v, String.Empty)
    End Function

    ''' <summary>
    ''' The stored text, which is empty when the field is missing, is assigned to SmartFloat.Text
    ''' and Float gives the Decimal. How empty or non-numeric text converts is therefore decided by
    ''' SmartFloat.
    ''' </summary>
    Private Function Number(ByVal field As String) As Decimal
        Dim f As New SmartFloat
        f.Text = Attr(field)
        Return f.Float
    End Function

    Public ReadOnly Property ItemTemplate() As String
        Get
            Return _itemTemplate
        End Get
    End Property
    Public ReadOnly Property LookUp() As String
        Get
            Return _lookup
        End Get
    End Property
    ''' <summary>The code format, its short placeholder "{0000}" written as "{0:0000}", e.g.
    ''' "AB{0:0000}".</summary>
    Public ReadOnly Property ItemCodeFormat() As String
        Get
            ' Trace: "AB{0000}" becomes "AB{0:0000}", four padded digits under String.Format. A
            ' format already written as "{0:0000}" contains no "{00" and stays as is, and so does
            ' "{0}", which then gives SequenceLen 0.
            Return Attr("_itemCodeFormat").Replace("{00", "{0:00")
        End Get
    End Property
    ''' <summary>Digits of the format's sequence number; 0 when the format has none.</summary>
    Public ReadOnly Property SequenceLen() As Integer
        Get
            ' Counts the zeros right after "{0:" up to "}": "AB{0:0000}" gives 4. Only the first
            ' placeholder is measured, and any other text inside the braces, e.g. "{0:#00}", fails
            ' the match and gives 0.
            Return Regex.Match(ItemCodeFormat, "(?<=\{0:)0+(?=\})").Value.Length
        End Get
    End Property

    ''' <summary>The format with the number after the highest existing item code of the same
    ''' prefix and width, e.g. "AB0042" after "AB0041"; the format itself when it has no
    ''' number.</summary>
    Public Function GetNextItemCode() As String
        Dim fmt As String = ItemCodeFormat
        Dim digits As Integer = SequenceLen
        ' Without a sequence the format is returned unchanged, so each call gives the same code.
        If digits = 0 Then Return fmt
        ' The prefix is everything before the first "{", e.g. "AB" for "AB{0:0000}"; text after
        ' the placeholder is not part of the pattern below.
        Dim prefix As String = Regex.Match(fmt, "^[^{]*").Value
        ' Escape makes prefix characters such as "." or "-" match literally. The pattern is
        ' anchored at both ends with exactly digits digits, so for "AB" and 4 digits "AB0041"
        ' counts while "AB041", "AB00041" and "XAB0041" do not.
        Dim pattern As New Regex("^" & Regex.Escape(prefix) & "([0-9]{" & digits & "})$")
        Dim last As Integer = 0
        ' Every call scans the whole IRInfoList, and each code is trimmed before matching.
        For Each item As IRInfo In IRInfoList.GetIRInfoList()
            Dim m As Match = pattern.Match(item.ItemCode.Trim)
            ' Keeps the highest number seen; the digits are compared as numbers, so "AB0100" beats
            ' "AB0099".
            If m.Success Then last = Math.Max(last, CInt(m.Groups(1).Value))
        Next
        ' With no matching code last stays 0 and the result is the first number, e.g. "AB0001".
        Return String.Format(fmt, last + 1)
    End Function

    Public ReadOnly Property Descriptn() As String
        Get
            Return Attr("_descriptn")
        End Get
    End Property
    Public ReadOnly Property UnitStock() As String
        Get
            Return Attr("_unitStock")
        End Get
    End Property
    Public ReadOnly Property UnitSale() As String
        Get
            Return Attr("_unitSale")
        End Get
    End Property
    ''' <summary>
    ''' Base prices are returned as the raw stored text; only UnitWght and the three cost fields are
    ''' converted to Decimal.
    ''' </summary>
    Public ReadOnly Property BasePrice1() As String
        Get
            Return Attr("_basePrice1")
        End Get
    End Property
    Public ReadOnly Property BasePrice2() As String
        Get
            Return Attr("_basePrice2")
        End Get
    End Property
    Public ReadOnly Property BasePrice3() As String
        Get
            Return Attr("_basePrice3")
        End Get
    End Property
    Public ReadOnly Property BasePrice4() As String
        Get
            Return Attr("_basePrice4")
        End Get
    End Property
    Public ReadOnly Property UnitWght() As Decimal
        Get
            Return Number("_unitWght")
        End Get
    End Property
    Public ReadOnly Property StdCost() As Decimal
        Get
            Return Number("_stdCost")
        End Get
    End Property
    Public ReadOnly Property LatCost() As Decimal
        Get
            Return Number("_latCost")
        End Get
    End Property
    Public ReadOnly Property AveCost() As Decimal
        Get
            Return Number("_aveCost")
        End Get
    End Property
    Public ReadOnly Property WholeUnit() As String
        Get
            Return Attr("_wholeUnit")
        End Get
    End Property
    Public ReadOnly Property WholeUnitSale() As String
        Get
            Return Attr("_wholeUnitSale")
        End Get
    End Property
    Public ReadOnly Property AllocMeth() As String
        Get
            Return Attr("_allocMeth")
        End Get
    End Property
    Public ReadOnly Property ItemProc() As String
        Get
            Return Attr("_itemProc")
        End Get
    End Property
    Public ReadOnly Property SuppCntrl() As String
        Get
            Return Attr("_suppCntrl")
        End Get
    End Property
    Public ReadOnly Property CustCntrl() As String
        Get
            Return Attr("_custCntrl")
        End Get
    End Property
    Public ReadOnly Property Comments() As String
        Get
            Return Attr("_comments")
        End Get
    End Property
    Public ReadOnly Property SalesAcc() As String
        Get
            Return Attr("_salesAcc")
        End Get
    End Property
    Public ReadOnly Property PurchAcc() As String
        Get
            Return Attr("_purchAcc")
        End Get
    End Property
    Public ReadOnly Property StFreq() As String
        Get
            Return Attr("_stFreq")
        End Get
    End Property
    Public ReadOnly Property AltItemCode() As String
        Get
            Return Attr("_altItemCode")
        End Get
    End Property
    Public ReadOnly Property AnalI0() As String
        Get
            Return Attr("_analI0")
        End Get
    End Property
    Public ReadOnly Property AnalI1() As String
        Get
            Return Attr("_analI1")
        End Get
    End Property
    Public ReadOnly Property AnalI2() As String
        Get
            Return Attr("_analI2")
        End Get
    End Property
    Public ReadOnly Property AnalI3() As String
        Get
            Return Attr("_analI3")
        End Get
    End Property
    Public ReadOnly Property AnalI4() As String
        Get
            Return Attr("_analI4")
        End Get
    End Property
    Public ReadOnly Property AnalI5() As String
        Get
            Return Attr("_analI5")
        End Get
    End Property
    Public ReadOnly Property AnalI6() As String
        Get
            Return Attr("_analI6")
        End Get
    End Property
    Public ReadOnly Property AnalI7() As String
        Get
            Return Attr("_analI7")
        End Get
    End Property
    Public ReadOnly Property AnalI8() As String
        Get
            Return Attr("_analI8")
        End Get
    End Property
    Public ReadOnly Property AnalI9() As String
        Get
            Return Attr("_analI9")
        End Get
    End Property
    Public ReadOnly Property CommCode() As String
        Get
            Return Attr("_commCode")
        End Get
    End Property
    Public ReadOnly Property AssemblyLevel() As String
        Get
            Return Attr("_assemblyLevel")
        End Get
    End Property
    Public ReadOnly Property ProcessComp() As String
        Get
            Return Attr("_processComp")
        End Get
    End Property
    Public ReadOnly Property SopExtDesc() As String
        Get
            Return Attr("_sopExtDesc")
        End Get
    End Property
    Public ReadOnly Property PopExtDesc() As String
        Get
            Return Attr("_popExtDesc")
        End Get
    End Property
    Public ReadOnly Property GliAccount1() As String
        Get
            Return Attr("_gliAccount1")
        End Get
    End Property
    Public ReadOnly Property GliAccount2() As String
        Get
            Return Attr("_gliAccount2")
        End Get
    End Property
    Public ReadOnly Property GliAccount3() As String
        Get
            Return Attr("_gliAccount3")
        End Get
    End Property
    Public ReadOnly Property GliAccount4() As String
        Get
            Return Attr("_gliAccount4")
        End Get
    End Property
    Public ReadOnly Property GliAccount5() As String
        Get
            Return Attr("_gliAccount5")
        End Get
    End Property
    Public ReadOnly Property GliAccount6() As String
        Get
            Return Attr("_gliAccount6")
        End Get
    End Property
    Public ReadOnly Property GliAccount7() As String
        Get
            Return Attr("_gliAccount7")
        End Get
    End Property
    Public ReadOnly Property GliAccount8() As String
        Get
            Return Attr("_gliAccount8")
        End Get
    End Property
    Public ReadOnly Property UpdPurchPrice() As String
        Get
            Return Attr("_updPurchPrice")
        End Get
    End Property
    Public ReadOnly Property DefPurchPrice() As String
        Get
            Return Attr("_defPurchPrice")
        End Get
    End Property
    Public ReadOnly Property SetPurchPrice() As String
        Get
            Return Attr("_setPurchPrice")
        End Get
    End Property
    Public ReadOnly Property ItemQuantity() As String
        Get
            Return Attr("_itemQuantity")
        End Get
    End Property

    ''' <summary>
    ''' The trimmed template key serves as the id CSLA asks for.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _itemTemplate
    End Function

    Friend Shared Function GetIRTInfo(ByVal row As velvatix_RFMSC) As IRTInfo
        Dim info As New IRTInfo
        ' KEY_FIELDS is trimmed on both sides here, so IRTInfoList can compare trimmed codes
        ' without trimming ItemTemplate again.
        info._itemTemplate = row.KEY_FIELDS.Trim
        info._lookup = If(row.LOOKUP, String.Empty).Trim
        Try
            ' Trailing padding is cut before parsing. Parse finishes before any attribute is read,
            ' so _data ends up either fully filled or empty. A null PSM_DATA becomes an empty
            ' string, which Parse rejects with an XmlException. The template is then returned with
            ' no fields, and every string property gives empty text.
            For Each a As XAttribute In XElement.Parse(If(row.PSM_DATA, String.Empty).TrimEnd).Attributes
                ' Values are trimmed, so padded attribute text comes back without surrounding
                ' spaces.
                info._data(a.Name.LocalName) = a.Value.Trim
            Next
        Catch ex As Xml.XmlException
            ' Bad XML is logged rather than thrown, so one broken row does not stop IRTInfoList
            ' from loading the rest.
            TextLogger.Log(ex)
        End Try
        Return info
    End Function

    ''' <summary>
    ''' Private: instances come only from GetIRTInfo.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
