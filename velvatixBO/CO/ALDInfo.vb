' Holds one read-only line of an ALD definition, built from a lookup table row. In that row the
' key fields carry the code and sequence, and the PSM_DATA text carries the other values, each cut
' out by field name through ClassSchema(Of ALD). The constructors are private, so instances come
' only from the factory methods: either from a row during ALDInfoList's fetch, or as a blank
' carrying just a code and sequence. CompareTo parses the code:sequence identity string built by
' GetIdValue, so ALDInfoList lookups can match an ID string or another ALDInfo.
#Region " Imports "

Imports System
Imports System.Text.RegularExpressions
Imports velvatix.BO.BusinessRules
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper


#End Region

#Region " ALDInfo "

Namespace CO
<Serializable()> _
    Public Class ALDInfo
        Inherits ReadOnlyBase(Of ALDInfo)
        Implements System.IComparable, IInfo

#Region " Business Methods "
        Private _aldCode As String = String.Empty
        Private _sequence As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _source As String = String.Empty
        Private _ratio As String = String.Empty
        Private _target As String = String.Empty
        Private _updated As String = String.Empty
        Private _postingLedger As String = String.Empty
        Private _postingOption As String = String.Empty
        Private _treferenceSequenceCode As String = String.Empty


        Public ReadOnly Property AldCode() As String
            Get
                Return _aldCode
            End Get
        End Property

        Public ReadOnly Property Sequence() As String
            Get
                Return _sequence
            End Get
        End Property

        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property
        Public ReadOnly Property Source() As String
            Get
                Return _source
            End Get
        End Property
        Public ReadOnly Property Ratio() As String
            Get
                Return _ratio
            End Get
        End Property
        Public ReadOnly Property Target() As String
            Get
                Return _target
            End Get
        End Property
        Public ReadOnly Property Updated() As String
            Get
                Return _updated
            End Get
        End Property
        Public ReadOnly Property PostingLedger() As String
            Get
                Return _postingLedger
            End Get
        End Property
        Public ReadOnly Property PostingOption() As String
            Get
                Return _postingOption
            End Get
        End Property

        ''' <summary>
        ''' The four posting flags test the single-letter posting option case-insensitively, so at
        ''' most one of them is true and all are false for an empty or other value.
        ''' </summary>
        Public ReadOnly Property Post() As Boolean
            Get
                Return _postingOption.Equals("P", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property Hold() As Boolean
            Get
                Return _postingOption.Equals("H", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property Rough() As Boolean
            Get
                Return _postingOption.Equals("R", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property File() As Boolean
            Get
                Return _postingOption.Equals("F", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property TreferenceSequenceCode() As String
            Get
                Return _treferenceSequenceCode
            End Get
        End Property

        ' used to support sorting by the combobox feature on the RO editable grid
        Protected Overrides Function GetIdValue() As Object
            ' The identity joins the trimmed code and sequence with a colon: code AB and sequence
            ' 01 give AB:01, the format CompareTo expects.
            Return String.Format("{0}:{1}", _aldCode.Trim, _sequence.Trim)
        End Function

        ' used to support sorting by the combobox feature on the RO editable grid
        Public Function CompareTo(ByVal IDObject As Object) As Integer _
                        Implements IComparable.CompareTo
            ' The argument must render as code:sequence; ALDInfoList.ContainsCode passes an
            ' ALDInfo here, so this relies on its ToString giving that identity text. For AB:01
            ' the regex yields AB (the text before the first colon) and then 01 (the text after
            ' it); an ID without a colon has no second match to read.
            Dim IDString As String = IDObject.ToString
            Dim matchColl As MatchCollection = Regex.Matches(IDString, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim pAldCode As String = matchColl(0).Value.Trim()
            Dim pSequence As String = matchColl(1).Value.Trim()

            ' The code is compared first and the sequence only on a tie, both as plain strings, so
            ' sequence 10 sorts before 9.
            If _aldCode.Trim < pAldCode Then Return -1
            If _aldCode.Trim > pAldCode Then Return 1
            If _sequence.Trim < pSequence Then Return -1
            If _sequence.Trim > pSequence Then Return 1
            Return 0
        End Function

        Public Shadows ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _aldCode
            End Get
        End Property

        Public Shadows ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _sequence
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _descriptn.ToUnicode
            End Get
        End Property

        ''' <summary>
        ''' Clears the list cache shared by every instance, not only this object's data.
        ''' </summary>
        Public Shadows Sub InvalidateCache()
            ' Unload the cache so it will be refetched
            ALDInfoList.InvalidateCache()
        End Sub

#End Region

#Region " FactoryMethods "

        Friend Shared Function GetALDInfo(ByVal dr As velvatix_RFMSC) As ALDInfo
            Return New ALDInfo(dr)
        End Function
        ''' <summary>
        ''' Gives a blank line with only the code and sequence set. ALDInfoList uses it as a match
        ''' key and as the result when a lookup finds nothing, so callers get an object rather than
        ''' Nothing.
        ''' </summary>
        Friend Shared Function EmptyALDInfo( _
            Optional ByVal pAldCode As String = "", Optional ByVal pSequence As String = "") As ALDInfo
            Dim Retvar As New ALDInfo
            With Retvar
                ._aldCode = pAldCode
                ._sequence = pSequence
            End With
            Return Retvar
        End Function


#End Region

#Region " Constructors "
        Private Sub New()
            ' prevent direct creation
        End Sub

        Private Sub New(ByVal _ALD As velvatix_RFMSC)
            ' create from the lookup table row
            Dim PSM_DATA As String = _ALD.PSM_DATA.TrimEnd()
            ' The code and sequence come from the key fields rather than the data block and are
            ' stored trimmed, which the exact code match in GetALDSequenceByCode relies on.
            _aldCode = ClassSchema(Of ALD).GetSubData("_aldCode", _ALD.KEY_FIELDS).Trim()
            _sequence = ClassSchema(Of ALD).GetSubData("_sequence", _ALD.KEY_FIELDS).Trim()
            _updated = _ALD.UPDATED.Trim()
            _descriptn = ClassSchema(Of ALD).GetSubData("_descriptn", PSM_DATA).Trim()
            _source = ClassSchema(Of ALD).GetSubData("_source", PSM_DATA).Trim()
            _ratio = ClassSchema(Of ALD).GetSubData("_ratio", PSM_DATA).Trim()
            _target = ClassSchema(Of ALD).GetSubData("_target", PSM_DATA).Trim()
            _postingLedger = ClassSchema(Of ALD).GetSubData("_postingLedger", PSM_DATA).Trim()
            _postingOption = ClassSchema(Of ALD).GetSubData("_postingOption", PSM_DATA).Trim()
            _treferenceSequenceCode = ClassSchema(Of ALD).GetSubData("_treferenceSequenceCode", PSM_DATA).Trim()
        End Sub


#End Region

    End Class
End Namespace

#End Region
