' Read-only snapshot of one CD record, built from a velvatix_RFMSC row for lists and lookups. The
' constructor unpacks PSM_DATA with the same ClassSchema(Of CD) names and trimming as CD's fetch,
' so both views of a row agree. The key is exposed both as CalCode and as IInfo.Code, and the
' description as Descriptn and IInfo.Description. CompareTo orders by key, and InvalidateCache
' forwards to CDInfoList.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper.Action
Imports velvatix.Helper.jalratoExtensions
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper
Namespace PB
<Serializable()> _
Public Class CDInfo
    Inherits ReadOnlyBase(Of CDInfo)
    Implements IInfo, IComparable

#Region " Business Properties "

    Private _calCode As String = String.Empty
    Private _lookUp As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _shortDescriptn As String = String.Empty
    Private _formula As String = String.Empty
    Private _priceBook As String = String.Empty
    Private _noSpliting As String = String.Empty
    Private _decimalPlace As String = 2
    Private _updated As String = String.Empty

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property CalCode() As String
        Get
            Return _calCode
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements Helper.IInfo.Code
        Get
            Return _calCode
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements Helper.IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property Descriptn() As String
        Get
            Return _descriptn
        End Get
    End Property

    Public ReadOnly Property ShortDescriptn() As String
        Get
            Return _shortDescriptn
        End Get
    End Property

    Public ReadOnly Property Formula() As String
        Get
            Return _formula
        End Get
    End Property

    Public ReadOnly Property PriceBook() As String
        Get
            Return _priceBook
        End Get
    End Property

    ''' <summary>
    ''' Same rule as CD: "Y" in any case is True, and anything else, including empty, is False.
    ''' </summary>
    Public ReadOnly Property NoSpliting() As Boolean
        Get
            Return _noSpliting.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Converted from the packed text on every read, while CD keeps DecimalPlace as a string.
    ''' </summary>
    Public ReadOnly Property DecimalPlace() As Integer
        Get
            Return _decimalPlace.ToInteger
        End Get
    End Property

    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property

#End Region

#Region " Base Overrides "

    Protected Overrides Function GetIdValue() As Object
        Return _calCode
    End Function

#End Region

    ''' <summary>
    ''' Compares this key with ID.ToString, so callers can pass a key string; for example, "A1"
    ''' against "B2" returns -1 and equal text returns 0. ID must not be Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
        If _calCode < ID.ToString Then Return -1
        If _calCode > ID.ToString Then Return 1
        Return 0
    End Function

    Public Sub InvalidateCache()
        CDInfoList.InvalidateCache()
    End Sub

#Region " Factory Methods "

    ''' <summary>
    ''' Friend, so rows can be turned into infos only from within this assembly.
    ''' </summary>
    Friend Shared Function GetCDInfo(ByVal dr As velvatix_RFMSC) As CDInfo
        Return New CDInfo(dr)
    End Function

    ''' <summary>
    ''' Returns an instance with empty fields and the declared default decimal value.
    ''' </summary>
    Public Shared Function EmptyCDInfo() As CDInfo
        Return New CDInfo()
    End Function

    Private Sub New(ByVal dr As velvatix_RFMSC)
        _calCode = dr.KEY_FIELDS.Trim
        _lookUp = dr.LOOKUP.TrimEnd
        Dim _data As String = dr.PSM_DATA.TrimEnd
        ' These names must match the ones CD passes to SetSubData, or the fields read back wrong.
        _descriptn = ClassSchema(Of CD).GetSubData("_descriptn", _data).TrimEnd
        _shortDescriptn = ClassSchema(Of CD).GetSubData("_shortDescriptn", _data).TrimEnd
        _formula = ClassSchema(Of CD).GetSubData("_formula", _data).Trim
        _priceBook = ClassSchema(Of CD).GetSubData("_priceBook", _data).Trim
        _noSpliting = ClassSchema(Of CD).GetSubData("_noSpliting", _data).Trim
        _decimalPlace = ClassSchema(Of CD).GetSubData("_decimalPlace", _data).Trim
        _updated = dr.UPDATED
    End Sub

    ''' <summary>
    ''' Leaves every field at its declared default.
    ''' </summary>
    Private Sub New()
        ' Allow creation of "empty" class
    End Sub
#End Region

End Class
End Namespace
