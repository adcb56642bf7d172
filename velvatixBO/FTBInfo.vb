Imports Csla
Imports Csla.Data
Imports velvatix.Helper

''' <summary>
''' One field of a customized form (velvatix_RFMSC, table code FTB): KEY_FIELDS is "FORM.FIELD"
''' (e.g. "JEUI.Descriptn"), PSM_DATA the attributes _descriptn and _maxLength of an element,
''' stored plain or compressed.
''' </summary>
<Serializable()>
Public Class FTBInfo
    Inherits ReadOnlyBase(Of FTBInfo)
    Implements IInfo

    ''' <summary>
    ''' This holds the "FORM.FIELD" key. It is trimmed when read from the table and defaults to an
    ''' empty string.
    ''' </summary>
    Private _ftbId As String = String.Empty
    Private _descriptn As String = String.Empty
    ''' <summary>
    ''' The value stays 0 when PSM_DATA is blank, unreadable, or has no _maxLength attribute.
    ''' </summary>
    Private _maxLength As Integer

    Public ReadOnly Property FtbId As String
        Get
            Return _ftbId
        End Get
    End Property

    Public ReadOnly Property Code As String Implements IInfo.Code
        Get
            Return _ftbId
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' LookUp returns the form name instead of a separate lookup field, so every field of one form
    ''' shares the same LookUp.
    ''' </summary>
    Public ReadOnly Property LookUp As String Implements IInfo.LookUp
        Get
            Return FormName
        End Get
    End Property

    ''' <summary>The form part of the id ("JEUI" for "JEUI.Descriptn").</summary>
    Public ReadOnly Property FormName As String
        Get
            Return _ftbId.Family
        End Get
    End Property

    Public ReadOnly Property MaxLength As Integer
        Get
            Return _maxLength
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _ftbId
    End Function

    ''' <summary>
    ''' A Nothing id becomes an empty string. No data is read, so Description is empty and MaxLength
    ''' is 0.
    ''' </summary>
    Public Shared Function EmptyFTBInfo(ByVal pFtbId As String) As FTBInfo
        Return New FTBInfo With {._ftbId = If(pFtbId, String.Empty)}
    End Function

    Friend Shared Function GetFTBInfo(ByVal dr As SafeDataReader) As FTBInfo
        ' The key is trimmed before it becomes the id, and the raw PSM_DATA text goes to ReadData
        ' unparsed.
        Dim res As New FTBInfo With {._ftbId = dr.GetString("KEY_FIELDS").Trim}
        res.ReadData(dr.GetString("PSM_DATA"))
        Return res
    End Function

    ''' <summary>
    ''' Blank data leaves the defaults. Compressed text is decompressed before parsing. For example,
    ''' &lt;f _descriptn="Memo" _maxLength="40"/&gt; gives "Memo" and 40. On a failure the error is
    ''' only logged; if _maxLength fails to convert, _descriptn has already been set.
    ''' </summary>
    Friend Sub ReadData(ByVal data As String)
        data = If(data, String.Empty).Trim
        If data = String.Empty Then Exit Sub
        If Compressor.IsCompressedString(data) Then data = Compressor.Decompress(data)
        Try
            Dim x As XElement = XElement.Parse(data)
            _descriptn = StrUtilities.DNz(x.@_descriptn, String.Empty)
            _maxLength = StrUtilities.DNz(x.@_maxLength, "0").ToInteger
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The constructor is private, so instances come only from EmptyFTBInfo and GetFTBInfo.
    ''' </summary>
    Private Sub New()
    End Sub
End Class

''' <summary>A form field definition as a business object (FTBInfo's data, read by id).</summary>
<Serializable()>
Public Class FTB
    Inherits ReadOnlyBase(Of FTB)
    ''' <summary>
    ''' The wrapper holds the FTBInfo found in the list as a reference, and each property reads
    ''' through to it.
    ''' </summary>
    Private _info As FTBInfo

    Public ReadOnly Property FtbId As String
        Get
            Return _info.FtbId
        End Get
    End Property

    Public ReadOnly Property Descriptn As String
        Get
            Return _info.Description
        End Get
    End Property

    Public ReadOnly Property MaxLength As Integer
        Get
            Return _info.MaxLength
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _info.FtbId
    End Function

    ''' <summary>
    ''' The id is resolved through FTBInfoList.ContainsCode. An unknown id stops with the NOSUCHITEM
    ''' message, naming "FTB" and the id.
    ''' </summary>
    Public Shared Function GetBO(ByVal id As String) As FTB
        Dim info As FTBInfo = Nothing
        If Not FTBInfoList.ContainsCode(id, info) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOSUCHITEM"), "FTB", id)
        Return New FTB With {._info = info}
    End Function

    ''' <summary>
    ''' The constructor is private, so GetBO is the only way to obtain an FTB.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
