Imports Csla
Imports velvatix.Helper

Namespace LA
''' <summary>Journal type (SSRFMSC row with SUN_TB "AJD"): the code in KEY_FIELDS, the settings
''' packed in SUN_DATA by the JD schema, read under the same field names JD uses.</summary>
<Serializable()> _
Public Class JDInfo
    Inherits ReadOnlyBase(Of JDInfo)
    Implements IInfo

    ''' <summary>
    ''' Code, identity and cache key of the type: the trimmed KEY_FIELDS value, or the code passed
    ''' to EmptyJDInfo.
    ''' </summary>
    Private _journalType As String = String.Empty
    Private _lookup As String = String.Empty
    ''' <summary>
    ''' The name is kept as stored, and Description converts it through VNI2UniCode on every read,
    ''' so GetJDInfo stays a plain copy of the row.
    ''' </summary>
    Friend _journalName As String = String.Empty
    ''' <summary>
    ''' The ten analysis slots: index i holds the setting read under the field name "_T" &amp; i.
    ''' The constructor fills every slot with String.Empty, so NeedT can call Equals on each slot
    ''' without a null check.
    ''' </summary>
    Private _T(9) As String
    Private _conversion As String = String.Empty
    Private _assetEntry As String = String.Empty
    Private _suppressJournalImport As String = String.Empty
    Private _sequenceCode As String = String.Empty
    Private _trefSequence As String = String.Empty
    Private _extendedDescTemplate As String = String.Empty
    Private _dag As String = String.Empty

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _journalType
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return StrUtilities.VNI2UniCode(_journalName)
        End Get
    End Property
    Public ReadOnly Property Conversion() As Boolean
        Get
            ' Conversion and AssetEntry match only an exact upper-case "Y". SuppressJournalImport
            ' below also accepts "y".
            Return _conversion = "Y"
        End Get
    End Property
    Public ReadOnly Property AssetEntry() As Boolean
        Get
            Return _assetEntry = "Y"
        End Get
    End Property
    Public ReadOnly Property SuppressJournalImport() As Boolean
        Get
            Return _suppressJournalImport.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Public ReadOnly Property SequenceCode() As String
        Get
            Return _sequenceCode
        End Get
    End Property
    Public ReadOnly Property TrefSequence() As String
        Get
            Return _trefSequence
        End Get
    End Property
    Public ReadOnly Property ExtendedDescTemplate() As String
        Get
            Return _extendedDescTemplate
        End Get
    End Property
    Public ReadOnly Property DataAccessGroup() As String
        Get
            Return _dag
        End Get
    End Property

    ''' <summary>True when one of the type's ten analysis slots names the category ("T3").</summary>
    Public Function NeedT(ByVal TCategory As String) As Boolean
        ' The category is trimmed and Nothing becomes empty. For example, " t3 " becomes "t3" and
        ' matches a slot holding "T3", because the scan ignores case.
        TCategory = If(TCategory, String.Empty).Trim
        ' Empty slots hold String.Empty, so without this early return an empty category would
        ' match every unused slot.
        If TCategory = String.Empty Then Return False
        Return _T.Any(Function(t) t.Equals(TCategory, StringComparison.OrdinalIgnoreCase))
    End Function

    Protected Overrides Function GetIdValue() As Object
        ' The journal type code serves as the CSLA identity, so two infos with the same code
        ' compare as the same object.
        Return _journalType
    End Function


    Public Shared Function EmptyJDInfo(ByVal code As String) As JDInfo
        ' This placeholder for an unknown code keeps the code, but every setting is empty.
        ' Conversion, AssetEntry and SuppressJournalImport are therefore False, and NeedT is False
        ' for any category.
        Return New JDInfo With {._journalType = If(code, String.Empty)}
    End Function

    Friend Shared Function GetJDInfo(ByVal row As SSRFMSC) As JDInfo
        Dim info As New JDInfo
        ' A Nothing column becomes empty. TrimEnd drops only trailing spaces, so the start of the
        ' packed text reaches GetSubData unchanged.
        Dim data As String = If(row.SUN_DATA, String.Empty).TrimEnd
        info._journalType = If(row.KEY_FIELDS, String.Empty).Trim
        info._lookup = If(row.LOOKUP, String.Empty).Trim
        ' Each setting is pulled out by its JD field name and trimmed, so surrounding spaces in
        ' the packed data never reach the comparisons in this class.
        info._journalName = ClassSchema(Of JD).GetSubData("_journalName", data).Trim
        For i As Integer = 0 To 9
            info._T(i) = ClassSchema(Of JD).GetSubData("_T" & i, data).Trim
        Next
        info._conversion = ClassSchema(Of JD).GetSubData("_conversion", data).Trim
        info._assetEntry = ClassSchema(Of JD).GetSubData("_assetEntry", data).Trim
        info._suppressJournalImport = ClassSchema(Of JD).GetSubData("_suppressJournalImport", data).Trim
        info._sequenceCode = ClassSchema(Of JD).GetSubData("_sequenceCode", data).Trim
        info._trefSequence = ClassSchema(Of JD).GetSubData("_trefSequence", data).Trim
        info._extendedDescTemplate = ClassSchema(Of JD).GetSubData("_extendedDescTemplate", data).Trim
        info._dag = ClassSchema(Of JD).GetSubData("_dag", data).Trim
        Return info
    End Function

    Private Sub New()
        For i As Integer = 0 To 9
            _T(i) = String.Empty
        Next
    End Sub
End Class
End Namespace
