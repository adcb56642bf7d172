' Wraps one reference-data row of the SDD table as a read-only CSLA object. The private
' constructor copies the key and lookup columns, then pulls up to six description/pattern/sample
' triples and a group of ledger document fields out of the XML held in PSM_DATA. Instances come
' only from the shared factories: GetSDDInfo for a database row, and EmptySDDInfo for a
' placeholder that carries just a code. The getters turn the raw fields into display text, falling
' back to resource strings for blank descriptions and putting samples in parentheses, while
' ShowESR and ShowExtendedLedgerInfo report whether either group holds any data. CompareTo lets
' SDDInfoList find items by trimmed code, and InvalidateCache forwards to that list's shared
' cache.
Imports System
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports velvatix.Helper
Imports velvatix.Helper.StrUtilities

Namespace LA

''' <summary>
''' SDDInfo object
''' </summary>
<Serializable>
Public Class SDDInfo
    Inherits ReadOnlyBase(Of SDDInfo)
    Implements IComparable
    Implements Helper.IInfo

    ''' <summary>
    ''' Stored trimmed at both ends by the row constructor, so CompareTo and GetIdValue see the code
    ''' without padding; EmptySDDInfo stores its argument untouched instead.
    ''' </summary>
    Private _sdCode As String = String.Empty 'corresponds to velvatix_RFMSC.KEY_FIELDS
    ''' <summary>
    ''' Only trailing blanks are removed from the lookup by the constructor; leading blanks are
    ''' kept.
    ''' </summary>
    Private _lookUp As String = String.Empty 'corresponds to velvatix_RFMSC.LOOKUP
    'XML fields
    Private _desc1 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    ''' <summary>
    ''' The desc, regex and sample fields stay String.Empty unless the constructor parses a
    ''' non-blank PSM_DATA; the public getters, not these fields, apply the display fallbacks and
    ''' formatting.
    ''' </summary>
    Private _regex1 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _sample1 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _desc2 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _regex2 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _sample2 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _desc3 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _regex3 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _sample3 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _desc4 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _regex4 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _sample4 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _desc5 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _regex5 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _sample5 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _desc6 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _regex6 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    Private _sample6 As String = String.Empty 'corresponds to an 'XML field' in velvatix_RFMSC.PSM_DATA
    ' /////////////////II - 12239
    Private _docNumber1 As String = String.Empty
    ''' <summary>
    ''' This group and _vchrNum are read from the same PSM_DATA XML as the triples above, and if any
    ''' one of them is non-empty, ShowExtendedLedgerInfo returns True.
    ''' </summary>
    Private _docNumber2 As String = String.Empty
    Private _docNumber3 As String = String.Empty
    Private _docNumber4 As String = String.Empty
    Private _extDesc1 As String = String.Empty
    Private _extDesc2 As String = String.Empty
    Private _extDesc3 As String = String.Empty
    Private _extDesc4 As String = String.Empty
    Private _vchrNum As String = String.Empty
    Private _extDate1 As String = String.Empty
    Private _docNumPref1 As String = String.Empty
    Private _extDate2 As String = String.Empty
    Private _docNumPref2 As String = String.Empty
    Private _extDate3 As String = String.Empty
    Private _docNumPref3 As String = String.Empty
    Private _extDate4 As String = String.Empty
    Private _docNumPref4 As String = String.Empty
    ' ///////////////////////////////////////

    'public properties
    Public ReadOnly Property SdCode() As String
        Get
            Return _sdCode
        End Get
    End Property

    Public ReadOnly Property Desc1() As String
        Get
            ' A blank stored description is replaced by the resource string keyed by the property
            ' name, so Desc1 to Desc6 never return an empty value; ShowESR tests the raw fields,
            ' so this fallback text alone does not make it return True.
            Return If(String.IsNullOrEmpty(_desc1), SatResourceProxy.ResStr("Desc1"), _desc1)
        End Get
    End Property
    Public ReadOnly Property Regex1() As String
        Get
            ' Returned as stored; an empty string here means no pattern was present in PSM_DATA
            ' for this slot.
            Return _regex1
        End Get
    End Property

    Public ReadOnly Property Sample1() As String
        Get
            If String.IsNullOrEmpty(_sample1) Then
                Return String.Empty
            Else
                ' A stored sample of 12-34 is returned as (12-34); an empty sample stays empty
                ' rather than becoming ().
                Return String.Format("({0})", _sample1)
            End If
        End Get
    End Property

    Public ReadOnly Property Desc2() As String
        Get
            Return If(String.IsNullOrEmpty(_desc2), SatResourceProxy.ResStr("Desc2"), _desc2)
        End Get
    End Property
    Public ReadOnly Property Regex2() As String
        Get
            Return _regex2
        End Get
    End Property
    Public ReadOnly Property Sample2() As String
        Get
            If String.IsNullOrEmpty(_sample2) Then
                Return String.Empty
            Else
                Return String.Format("({0})", _sample2)
            End If
        End Get
    End Property

    Public ReadOnly Property Desc3() As String
        Get
            Return If(String.IsNullOrEmpty(_desc3), SatResourceProxy.ResStr("Desc3"), _desc3)
        End Get
    End Property
    Public ReadOnly Property Regex3() As String
        Get
            Return _regex3
        End Get
    End Property
    Public ReadOnly Property Sample3() As String
        Get
            If String.IsNullOrEmpty(_sample3) Then
                Return String.Empty
            Else
                Return String.Format("({0})", _sample3)
            End If
        End Get
    End Property

    Public ReadOnly Property Desc4() As String
        Get
            Return If(String.IsNullOrEmpty(_desc4), SatResourceProxy.ResStr("Desc4"), _desc4)
        End Get
    End Property
    Public ReadOnly Property Regex4() As String
        Get
            Return _regex4
        End Get
    End Property
    Public ReadOnly Property Sample4() As String
        Get
            If String.IsNullOrEmpty(_sample4) Then
                Return String.Empty
            Else
                Return String.Format("({0})", _sample4)
            End If
        End Get
    End Property

    Public ReadOnly Property Desc5() As String
        Get
            Return If(String.IsNullOrEmpty(_desc5), SatResourceProxy.ResStr("Desc5"), _desc5)
        End Get
    End Property
    Public ReadOnly Property Regex5() As String
        Get
            Return _regex5
        End Get
    End Property
    Public ReadOnly Property Sample5() As String
        Get
            If String.IsNullOrEmpty(_sample5) Then
                Return String.Empty
            Else
                Return String.Format("({0})", _sample5)
            End If
        End Get
    End Property

    Public ReadOnly Property Desc6() As String
        Get
            Return If(String.IsNullOrEmpty(_desc6), SatResourceProxy.ResStr("Desc6"), _desc6)
        End Get
    End Property
    Public ReadOnly Property Regex6() As String
        Get
            Return _regex6
        End Get
    End Property
    Public ReadOnly Property Sample6() As String
        Get
            If String.IsNullOrEmpty(_sample6) Then
                Return String.Empty
            Else
                Return String.Format("({0})", _sample6)
            End If
        End Get
    End Property


    ''' <summary>
    ''' Return the business object key values.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        ' The key is the code as stored: trimmed for rows from the database, as passed for
        ' placeholders from EmptySDDInfo.
        Return _sdCode
    End Function

    ''' <summary>
    ''' Compares this item's trimmed code with the trimmed ToString text of the argument, using the
    ''' VB string operators; a stored code AB against the argument " AB " gives 0.
    ''' SDDInfoList.ContainsCode selects entries by this 0 result.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim lsht As String = IDObject.ToString()
        Dim rsht As String = lsht.Trim()
        If (_sdCode.Trim() < rsht) Then Return -1
        If (_sdCode.Trim() > rsht) Then Return 1
        Return 0
    End Function

    Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
        Get
            Return _sdCode
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
        Get
            ' Every instance returns the same resource template; neither the code nor any Desc
            ' value takes part in it.
            Return SatResourceProxy.ResStr("Standard Description Template")
        End Get
    End Property

    Public Sub InvalidateCache()
        ' Clears the list cache shared by all callers, not only this item, so the next
        ' SDDInfoList.GetSDDInfoList call fetches again.
        SDDInfoList.InvalidateCache()
    End Sub
    ' //////////////////////// II - 12239
    Public ReadOnly Property DocNumber1() As String
        Get
            Return _docNumber1
        End Get
    End Property

    Public ReadOnly Property DocNumber2() As String
        Get
            Return _docNumber2
        End Get
    End Property

    Public ReadOnly Property DocNumber3() As String
        Get
            Return _docNumber3
        End Get
    End Property

    Public ReadOnly Property DocNumber4() As String
        Get
            Return _docNumber4
        End Get
    End Property

    Public ReadOnly Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
    End Property

    Public ReadOnly Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
    End Property

    Public ReadOnly Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
    End Property

    Public ReadOnly Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
    End Property

    Public ReadOnly Property VchrNum() As String
        Get
            Return _vchrNum
        End Get
    End Property

    Public ReadOnly Property ExtDate1() As String
        Get
            Return _extDate1
        End Get
    End Property

    Public ReadOnly Property DocNumPref1() As String
        Get
            Return _docNumPref1
        End Get
    End Property

    Public ReadOnly Property ExtDate2() As String
        Get
            Return _extDate2
        End Get
    End Property

    Public ReadOnly Property DocNumPref2() As String
        Get
            Return _docNumPref2
        End Get
    End Property

    Public ReadOnly Property ExtDate3() As String
        Get
            Return _extDate3
        End Get
    End Property

    Public ReadOnly Property DocNumPref3() As String
        Get
            Return _docNumPref3
        End Get
    End Property

    Public ReadOnly Property ExtDate4() As String
        Get
            Return _extDate4
        End Get
    End Property

    Public ReadOnly Property DocNumPref4() As String
        Get
            Return _docNumPref4
        End Get
    End Property

    Friend Shared Function GetSDDInfo(ByVal dr As velvatix_RFMSC) As SDDInfo
        ' Called by SDDInfoList.DataPortal_Fetch once for each row it reads.
        Return New SDDInfo(dr)
    End Function

    Public Shared Function EmptySDDInfo(Optional ByVal pSdCode As String = "") As SDDInfo
        ' Built through the private parameterless constructor, so every other field keeps its
        ' String.Empty default and the Desc getters of a placeholder still yield the resource
        ' fallbacks.
        Dim emptyInfo As New SDDInfo
        With emptyInfo
            ' The code is kept exactly as passed, with no trimming; the default is an empty
            ' string.
            ._sdCode = pSdCode
        End With
        Return emptyInfo
    End Function

    Private Sub New(ByVal _SDD As velvatix_RFMSC)
        _sdCode = _SDD.KEY_FIELDS.Trim()
        _lookUp = _SDD.LOOKUP.TrimEnd()

        ' A blank or whitespace-only PSM_DATA skips parsing, and all XML-backed fields keep
        ' String.Empty.
        Dim pSMDat As String = _SDD.PSM_DATA.TrimEnd()

        If Not String.IsNullOrEmpty(pSMDat) Then
            ' XElement.Parse throws on malformed XML, and the exception leaves this constructor,
            ' so the fetch creating this row stops there.
            Dim doc As XElement = XElement.Parse(pSMDat)

            ' Descendants searches the whole tree, and the VB Value extension gives the first
            ' matching element's text, or Nothing if none exists; XName.Get with a bare name
            ' matches only elements without a namespace. That result is passed to DNz with
            ' String.Empty as its second argument.
            _desc1 = DNz(doc.Descendants(XName.Get("Desc1")).Value, String.Empty)
            _regex1 = DNz(doc.Descendants(XName.Get("Regex1")).Value, String.Empty)
            _sample1 = DNz(doc.Descendants(XName.Get("Sample1")).Value, String.Empty)

            _desc2 = DNz(doc.Descendants(XName.Get("Desc2")).Value, String.Empty)
            _regex2 = DNz(doc.Descendants(XName.Get("Regex2")).Value, String.Empty)
            _sample2 = DNz(doc.Descendants(XName.Get("Sample2")).Value, String.Empty)

            _desc3 = DNz(doc.Descendants(XName.Get("Desc3")).Value, String.Empty)
            _regex3 = DNz(doc.Descendants(XName.Get("Regex3")).Value, String.Empty)
            _sample3 = DNz(doc.Descendants(XName.Get("Sample3")).Value, String.Empty)

            _desc4 = DNz(doc.Descendants(XName.Get("Desc4")).Value, String.Empty)
            _regex4 = DNz(doc.Descendants(XName.Get("Regex4")).Value, String.Empty)
            _sample4 = DNz(doc.Descendants(XName.Get("Sample4")).Value, String.Empty)

            _desc5 = DNz(doc.Descendants(XName.Get("Desc5")).Value, String.Empty)
            _regex5 = DNz(doc.Descendants(XName.Get("Regex5")).Value, String.Empty)
            _sample5 = DNz(doc.Descendants(XName.Get("Sample5")).Value, String.Empty)

            _desc6 = DNz(doc.Descendants(XName.Get("Desc6")).Value, String.Empty)
            _regex6 = DNz(doc.Descendants(XName.Get("Regex6")).Value, String.Empty)
            _sample6 = DNz(doc.Descendants(XName.Get("Sample6")).Value, String.Empty)

            _docNumber1 = DNz(doc.Descendants(XName.Get("DocNumber1")).Value, String.Empty)
            _docNumber2 = DNz(doc.Descendants(XName.Get("DocNumber2")).Value, String.Empty)
            _docNumber3 = DNz(doc.Descendants(XName.Get("DocNumber3")).Value, String.Empty)
            _docNumber4 = DNz(doc.Descendants(XName.Get("DocNumber4")).Value, String.Empty)

            _extDesc1 = DNz(doc.Descendants(XName.Get("ExtDesc1")).Value, String.Empty)
            _extDesc2 = DNz(doc.Descendants(XName.Get("ExtDesc2")).Value, String.Empty)
            _extDesc3 = DNz(doc.Descendants(XName.Get("ExtDesc3")).Value, String.Empty)
            _extDesc4 = DNz(doc.Descendants(XName.Get("ExtDesc4")).Value, String.Empty)

            _docNumPref1 = DNz(doc.Descendants(XName.Get("DocNumPref1")).Value, String.Empty)
            _extDate1 = DNz(doc.Descendants(XName.Get("ExtDate1")).Value, String.Empty)
            _docNumPref2 = DNz(doc.Descendants(XName.Get("DocNumPref2")).Value, String.Empty)
            _extDate2 = DNz(doc.Descendants(XName.Get("ExtDate2")).Value, String.Empty)
            _docNumPref3 = DNz(doc.Descendants(XName.Get("DocNumPref3")).Value, String.Empty)
            _extDate3 = DNz(doc.Descendants(XName.Get("ExtDate3")).Value, String.Empty)
            _docNumPref4 = DNz(doc.Descendants(XName.Get("DocNumPref4")).Value, String.Empty)
            _extDate4 = DNz(doc.Descendants(XName.Get("ExtDate4")).Value, String.Empty)

            _vchrNum = DNz(doc.Descendants(XName.Get("VchrNum")).Value, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Only EmptySDDInfo uses this constructor, so such objects start with every field at
    ''' String.Empty.
    ''' </summary>
    Private Sub New()
        ' require use of factory method 
    End Sub

    Public Function ShowESR() As Boolean
        ' Returns True when at least one of the six stored descriptions is non-empty; for example,
        ' with only _desc4 set it gives True, and with all six empty it gives False.
        Return Not (String.IsNullOrEmpty(_desc1) AndAlso String.IsNullOrEmpty(_desc2) _
        AndAlso String.IsNullOrEmpty(_desc3) AndAlso String.IsNullOrEmpty(_desc4) _
         AndAlso String.IsNullOrEmpty(_desc5) AndAlso String.IsNullOrEmpty(_desc6))
    End Function

    Public Function ShowExtendedLedgerInfo() As Boolean
        ' Returns True when any of the 17 ledger fields is non-empty, checked on the raw fields; a
        ' row whose PSM_DATA is blank always gives False.
        Return Not (String.IsNullOrEmpty(_vchrNum) AndAlso String.IsNullOrEmpty(_docNumber1) _
        AndAlso String.IsNullOrEmpty(_docNumber2) AndAlso String.IsNullOrEmpty(_docNumber3) _
         AndAlso String.IsNullOrEmpty(_docNumber4) AndAlso String.IsNullOrEmpty(_docNumPref1) _
         AndAlso String.IsNullOrEmpty(_docNumPref2) AndAlso String.IsNullOrEmpty(_docNumPref3) _
         AndAlso String.IsNullOrEmpty(_docNumPref4) AndAlso String.IsNullOrEmpty(_extDate1) _
         AndAlso String.IsNullOrEmpty(_extDate2) AndAlso String.IsNullOrEmpty(_extDate3) AndAlso String.IsNullOrEmpty(_extDate4) _
         AndAlso String.IsNullOrEmpty(_extDesc1) AndAlso String.IsNullOrEmpty(_extDesc2) AndAlso String.IsNullOrEmpty(_extDesc3) _
         AndAlso String.IsNullOrEmpty(_extDesc4))
    End Function
End Class

End Namespace
