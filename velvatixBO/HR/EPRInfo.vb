' Holds one read-only journal line keyed by journal number and line number, exposing employee
' code, description, posting details, ten analysis codes, five extended dates, a base salary,
' thirty amounts and five extended descriptions. The identity key is "journal:line", built by
' GetIdValue, and CompareTo parses a string of that shape back into two integers, comparing
' journal number first and line second. Code, LookUp and Description map the record onto the IInfo
' interface. Instances come from GetEPRInfo, which reads a SafeDataReader row, or from
' EmptyEPRInfo, which sets only the two key numbers. InvalidateCache passes the request on to the
' shared EPRInfoList cache.
Imports Csla
Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace HR
<Serializable()> _
Partial Public Class EPRInfo
    Inherits ReadOnlyBase(Of EPRInfo)
    Implements System.IComparable
    Implements velvatix.Helper.IInfo

    ''' <summary>
    ''' Journal number and line number together form the record's identity in GetIdValue, CompareTo
    ''' and Code, so both must be set for keys to be distinct.
    ''' </summary>
    Private _jrnalNo As Integer
    Private _jrnalLine As Integer
    ''' <summary>
    ''' Period and the three SmartDate fields below are stored as helper types and reach callers
    ''' only as their Text, never as typed values.
    ''' </summary>
    Private _period As velvatix.Helper.SmartPeriod
    Private _transDate As velvatix.Helper.SmartDate
    Private _treference As String
    Private _descriptn As String
    Private _emplCode As String
    Private _entryBy As String
    Private _entryDate As velvatix.Helper.SmartDate
    Private _postedBy As String
    Private _postedDate As velvatix.Helper.SmartDate
    Private _convCode As String
    Private _analY0 As String
    Private _analY1 As String
    Private _analY2 As String
    Private _analY3 As String
    Private _analY4 As String
    Private _analY5 As String
    Private _analY6 As String
    Private _analY7 As String
    Private _analY8 As String
    Private _analY9 As String
    ''' <summary>
    ''' The extended date fields are typed SmartFloat, not SmartDate, and their properties likewise
    ''' return only the Text form.
    ''' </summary>
    Private _extDate1 As velvatix.Helper.SmartFloat
    Private _extDate2 As velvatix.Helper.SmartFloat
    Private _extDate3 As velvatix.Helper.SmartFloat
    Private _extDate4 As velvatix.Helper.SmartFloat
    Private _extDate5 As velvatix.Helper.SmartFloat
    ''' <summary>
    ''' The base salary and the thirty numbered amounts are returned unchanged as Decimal, with no
    ''' rounding or summing in this class.
    ''' </summary>
    Private _baseSalary As Decimal
    Private _value01 As Decimal
    Private _value02 As Decimal
    Private _value03 As Decimal
    Private _value04 As Decimal
    Private _value05 As Decimal
    Private _value06 As Decimal
    Private _value07 As Decimal
    Private _value08 As Decimal
    Private _value09 As Decimal
    Private _value10 As Decimal
    Private _value11 As Decimal
    Private _value12 As Decimal
    Private _value13 As Decimal
    Private _value14 As Decimal
    Private _value15 As Decimal
    Private _value16 As Decimal
    Private _value17 As Decimal
    Private _value18 As Decimal
    Private _value19 As Decimal
    Private _value20 As Decimal
    Private _value21 As Decimal
    Private _value22 As Decimal
    Private _value23 As Decimal
    Private _value24 As Decimal
    Private _value25 As Decimal
    Private _value26 As Decimal
    Private _value27 As Decimal
    Private _value28 As Decimal
    Private _value29 As Decimal
    Private _value30 As Decimal
    Private _extDesc1 As String
    Private _extDesc2 As String
    Private _extDesc3 As String
    Private _extDesc4 As String
    Private _extDesc5 As String


    Public ReadOnly Property JrnalNo As Integer
        Get
            Return _jrnalNo
        End Get
    End Property
    Public ReadOnly Property JrnalLine As Integer
        Get
            Return _jrnalLine
        End Get
    End Property
    ''' <summary>
    ''' Returns the text form of the SmartPeriod, so callers that need to compare periods must parse
    ''' this string themselves.
    ''' </summary>
    Public ReadOnly Property Period As String
        Get
            Return _period.Text
        End Get
    End Property
    Public ReadOnly Property TransDate As String
        Get
            Return _transDate.Text
        End Get
    End Property
    Public ReadOnly Property Treference As String
        Get
            Return _treference
        End Get
    End Property
    Public ReadOnly Property Descriptn As String
        Get
            Return _descriptn
        End Get
    End Property
    Public ReadOnly Property EmplCode As String
        Get
            Return _emplCode
        End Get
    End Property
    Public ReadOnly Property EntryBy As String
        Get
            Return _entryBy
        End Get
    End Property
    Public ReadOnly Property EntryDate As String
        Get
            Return _entryDate.Text
        End Get
    End Property
    Public ReadOnly Property PostedBy As String
        Get
            Return _postedBy
        End Get
    End Property
    Public ReadOnly Property PostedDate As String
        Get
            Return _postedDate.Text
        End Get
    End Property
    Public ReadOnly Property ConvCode As String
        Get
            Return _convCode
        End Get
    End Property
    Public ReadOnly Property AnalY0 As String
        Get
            Return _analY0
        End Get
    End Property
    Public ReadOnly Property AnalY1 As String
        Get
            Return _analY1
        End Get
    End Property
    Public ReadOnly Property AnalY2 As String
        Get
            Return _analY2
        End Get
    End Property
    Public ReadOnly Property AnalY3 As String
        Get
            Return _analY3
        End Get
    End Property
    Public ReadOnly Property AnalY4 As String
        Get
            Return _analY4
        End Get
    End Property
    Public ReadOnly Property AnalY5 As String
        Get
            Return _analY5
        End Get
    End Property
    Public ReadOnly Property AnalY6 As String
        Get
            Return _analY6
        End Get
    End Property
    Public ReadOnly Property AnalY7 As String
        Get
            Return _analY7
        End Get
    End Property
    Public ReadOnly Property AnalY8 As String
        Get
            Return _analY8
        End Get
    End Property
    Public ReadOnly Property AnalY9 As String
        Get
            Return _analY9
        End Get
    End Property
    Public ReadOnly Property ExtDate1 As String
        Get
            Return _extDate1.Text
        End Get
    End Property
    Public ReadOnly Property ExtDate2 As String
        Get
            Return _extDate2.Text
        End Get
    End Property
    Public ReadOnly Property ExtDate3 As String
        Get
            Return _extDate3.Text
        End Get
    End Property
    Public ReadOnly Property ExtDate4 As String
        Get
            Return _extDate4.Text
        End Get
    End Property
    Public ReadOnly Property ExtDate5 As String
        Get
            Return _extDate5.Text
        End Get
    End Property
    Public ReadOnly Property BaseSalary As Decimal
        Get
            Return _baseSalary
        End Get
    End Property
    Public ReadOnly Property Value01 As Decimal
        Get
            Return _value01
        End Get
    End Property
    Public ReadOnly Property Value02 As Decimal
        Get
            Return _value02
        End Get
    End Property
    Public ReadOnly Property Value03 As Decimal
        Get
            Return _value03
        End Get
    End Property
    Public ReadOnly Property Value04 As Decimal
        Get
            Return _value04
        End Get
    End Property
    Public ReadOnly Property Value05 As Decimal
        Get
            Return _value05
        End Get
    End Property
    Public ReadOnly Property Value06 As Decimal
        Get
            Return _value06
        End Get
    End Property
    Public ReadOnly Property Value07 As Decimal
        Get
            Return _value07
        End Get
    End Property
    Public ReadOnly Property Value08 As Decimal
        Get
            Return _value08
        End Get
    End Property
    Public ReadOnly Property Value09 As Decimal
        Get
            Return _value09
        End Get
    End Property
    Public ReadOnly Property Value10 As Decimal
        Get
            Return _value10
        End Get
    End Property
    Public ReadOnly Property Value11 As Decimal
        Get
            Return _value11
        End Get
    End Property
    Public ReadOnly Property Value12 As Decimal
        Get
            Return _value12
        End Get
    End Property
    Public ReadOnly Property Value13 As Decimal
        Get
            Return _value13
        End Get
    End Property
    Public ReadOnly Property Value14 As Decimal
        Get
            Return _value14
        End Get
    End Property
    Public ReadOnly Property Value15 As Decimal
        Get
            Return _value15
        End Get
    End Property
    Public ReadOnly Property Value16 As Decimal
        Get
            Return _value16
        End Get
    End Property
    Public ReadOnly Property Value17 As Decimal
        Get
            Return _value17
        End Get
    End Property
    Public ReadOnly Property Value18 As Decimal
        Get
            Return _value18
        End Get
    End Property
    Public ReadOnly Property Value19 As Decimal
        Get
            Return _value19
        End Get
    End Property
    Public ReadOnly Property Value20 As Decimal
        Get
            Return _value20
        End Get
    End Property
    Public ReadOnly Property Value21 As Decimal
        Get
            Return _value21
        End Get
    End Property
    Public ReadOnly Property Value22 As Decimal
        Get
            Return _value22
        End Get
    End Property
    Public ReadOnly Property Value23 As Decimal
        Get
            Return _value23
        End Get
    End Property
    Public ReadOnly Property Value24 As Decimal
        Get
            Return _value24
        End Get
    End Property
    Public ReadOnly Property Value25 As Decimal
        Get
            Return _value25
        End Get
    End Property
    Public ReadOnly Property Value26 As Decimal
        Get
            Return _value26
        End Get
    End Property
    Public ReadOnly Property Value27 As Decimal
        Get
            Return _value27
        End Get
    End Property
    Public ReadOnly Property Value28 As Decimal
        Get
            Return _value28
        End Get
    End Property
    Public ReadOnly Property Value29 As Decimal
        Get
            Return _value29
        End Get
    End Property
    Public ReadOnly Property Value30 As Decimal
        Get
            Return _value30
        End Get
    End Property
    Public ReadOnly Property ExtDesc1 As String
        Get
            Return _extDesc1
        End Get
    End Property
    Public ReadOnly Property ExtDesc2 As String
        Get
            Return _extDesc2
        End Get
    End Property
    Public ReadOnly Property ExtDesc3 As String
        Get
            Return _extDesc3
        End Get
    End Property
    Public ReadOnly Property ExtDesc4 As String
        Get
            Return _extDesc4
        End Get
    End Property
    Public ReadOnly Property ExtDesc5 As String
        Get
            Return _extDesc5
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _jrnalNo, _jrnalLine)
    End Function

    ''' <summary>
    ''' Accepts any object and works only on its ToString, so the argument must render as
    ''' "journal:line". A string with no colon yields a single match, and reading m(1) then fails
    ''' with an out-of-range error.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sEmp As String = IDObject.ToString

        ' The second alternative matches the text from the start up to the first colon, and the
        ' first matches each run that follows a colon. For "12:3" the matches are "12" and then
        ' "3"; any parts after a second colon are ignored.
        Dim r As Regex = New Regex("(?<=[\:])[^\:]*|^[^\:]*")
        Dim m As MatchCollection = r.Matches(sEmp)

        ' The first match is taken as the journal number and the second as the line; Trim lets "12
        ' : 3" parse the same as "12:3".
        Dim lno As Integer = m(0).Value.Trim.ToInteger
        Dim ln As Integer = m(1).Value.Trim.ToInteger

        If _jrnalNo < lno Then Return -1
        If _jrnalNo > lno Then Return 1
        If _jrnalLine < ln Then Return -1
        If _jrnalLine > ln Then Return 1

        ' Zero only when both numbers match, which is the same test GetIdValue's key encodes.
        Return 0
    End Function

    Public ReadOnly Property Code As String Implements velvatix.Helper.IInfo.Code
        Get
            Return String.Format("{0:00000}_{1:00000}", JrnalNo, JrnalLine)
        End Get
    End Property

    ''' <summary>
    ''' The employee code is what IInfo exposes for lookups, so searches by LookUp find records by
    ''' employee, not by journal.
    ''' </summary>
    Public ReadOnly Property LookUp As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _emplCode
        End Get
    End Property

    ''' <summary>
    ''' Returns the same text as Descriptn, under the name the IInfo interface requires.
    ''' </summary>
    Public ReadOnly Property Description As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' Affects only the shared EPRInfoList cache and leaves this instance's own values unchanged,
    ''' so a caller holding it still sees the old data.
    ''' </summary>
    Public Sub InvalidateCache()
        EPRInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Friend, so only code in this assembly can turn a reader row into a record. Every field is
    ''' filled from the current row of dr.
    ''' </summary>
    Friend Shared Function GetEPRInfo(ByVal dr As Csla.Data.SafeDataReader) As EPRInfo
        Return New EPRInfo(dr)
    End Function

    ''' <summary>
    ''' Because this runs inside the class, the object initializer can set the private key fields
    ''' directly, which no outside caller can do.
    ''' </summary>
    Friend Shared Function EmptyEPRInfo(Optional ByVal pJrnalNo As Integer = 0, Optional ByVal pJrnalLine As Integer = 0) As EPRInfo
        ' The record comes back with the given journal number and line (both 0 by default) and
        ' every other field at its default. With the defaults its Code is "00000_00000" and its
        ' identity key is "0:0".
        Return New EPRInfo() With {._jrnalNo = pJrnalNo, ._jrnalLine = pJrnalLine}
    End Function
End Class
End Namespace
