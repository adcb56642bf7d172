' Holds one read-only event type record: a trimmed code plus description, suspend, label, flag and
' analysis strings, all read from attributes of an XML document stored in a data row. EVTInfoList
' builds each instance through GetEVTInfo while fetching rows, and EmptyEVTInfo yields a
' placeholder carrying only a code for lookups that find nothing. The IInfo members expose the
' code, the suspend value and the description under the generic names Code, LookUp and
' Description, and CompareTo orders instances by trimmed code. Every field starts as String.Empty,
' so values that are unset or never parsed read as empty rather than Nothing.
Imports System.Data.Linq
Imports velvatix.Helper
Imports velvatix.Helper.StrUtilities

Namespace HR

    ''' <summary>
    ''' Marked serializable, as CSLA business objects must be to pass through the data portal.
    ''' </summary>
    <Serializable()> _
    Public Class EVTInfo
        Inherits Csla.ReadOnlyBase(Of EVTInfo)
        Implements System.IComparable
        Implements velvatix.Helper.IInfo

#Region " Properties "

        ''' <summary>
        ''' Each string property returns its field unchanged, because the constructor has already
        ''' trimmed every value it read.
        ''' </summary>
        Public ReadOnly Property EventType() As String
            Get
                Return Me._eventType
            End Get
        End Property

        Public ReadOnly Property Descriptn() As String
            Get
                Return Me._descriptn
            End Get
        End Property

        Public ReadOnly Property Suspend() As String
            Get
                Return Me._suspend
            End Get
        End Property

        ''' <summary>
        ''' NameEvValue0 to NameEvValue9 each return the value of the like-named XML attribute, or
        ''' an empty string when that attribute was absent or the XML could not be parsed.
        ''' </summary>
        Public ReadOnly Property NameEvValue0() As String
            Get
                Return Me._nameEvValue0
            End Get
        End Property

        Public ReadOnly Property NameEvValue1() As String
            Get
                Return Me._nameEvValue1
            End Get
        End Property

        Public ReadOnly Property NameEvValue2() As String
            Get
                Return Me._nameEvValue2
            End Get
        End Property

        Public ReadOnly Property NameEvValue3() As String
            Get
                Return Me._nameEvValue3
            End Get
        End Property

        Public ReadOnly Property NameEvValue4() As String
            Get
                Return Me._nameEvValue4
            End Get
        End Property

        Public ReadOnly Property NameEvValue5() As String
            Get
                Return Me._nameEvValue5
            End Get
        End Property

        Public ReadOnly Property NameEvValue6() As String
            Get
                Return Me._nameEvValue6
            End Get
        End Property

        Public ReadOnly Property NameEvValue7() As String
            Get
                Return Me._nameEvValue7
            End Get
        End Property

        Public ReadOnly Property NameEvValue8() As String
            Get
                Return Me._nameEvValue8
            End Get
        End Property

        Public ReadOnly Property NameEvValue9() As String
            Get
                Return Me._nameEvValue9
            End Get
        End Property

        ''' <summary>
        ''' Date labels are kept as plain strings; nothing in this class parses them, so whatever
        ''' text was stored is passed through as is.
        ''' </summary>
        Public ReadOnly Property NameEvDate1() As String
            Get
                Return Me._nameEvDate1
            End Get
        End Property

        Public ReadOnly Property NameEvDate2() As String
            Get
                Return Me._nameEvDate2
            End Get
        End Property

        Public ReadOnly Property NameEvDate3() As String
            Get
                Return Me._nameEvDate3
            End Get
        End Property

        Public ReadOnly Property NameEvDate4() As String
            Get
                Return Me._nameEvDate4
            End Get
        End Property

        Public ReadOnly Property NameEvDate5() As String
            Get
                Return Me._nameEvDate5
            End Get
        End Property

        ''' <summary>
        ''' The description labels are numbered 1 to 5, like the date labels, while the value labels
        ''' and analysis fields start at 0.
        ''' </summary>
        Public ReadOnly Property NameEvDesc1() As String
            Get
                Return Me._nameEvDesc1
            End Get
        End Property

        Public ReadOnly Property NameEvDesc2() As String
            Get
                Return Me._nameEvDesc2
            End Get
        End Property

        Public ReadOnly Property NameEvDesc3() As String
            Get
                Return Me._nameEvDesc3
            End Get
        End Property

        Public ReadOnly Property NameEvDesc4() As String
            Get
                Return Me._nameEvDesc4
            End Get
        End Property


        Public ReadOnly Property NameEvDesc5() As String
            Get
                Return Me._nameEvDesc5
            End Get
        End Property

        ''' <summary>
        ''' A text flag becomes a Boolean here: only "Y" or "y" gives True, so "N", "Yes", an empty
        ''' string or a missing attribute all give False.
        ''' </summary>
        Public ReadOnly Property AssetEntry() As Boolean
            Get
                Return _assetEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property AccountPerLine() As Boolean
            Get
                Return _accountPerLine.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Same rule as AssetEntry: the stored text must equal "Y" ignoring case, otherwise the
        ''' result is False.
        ''' </summary>
        Public ReadOnly Property WrkLocationEntry() As Boolean
            Get
                Return _wrkLocationEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property DocumentEntry() As Boolean
            Get
                Return _documentEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' EvAnalysis0 to EvAnalysis9 return the trimmed analysis attributes exactly as stored,
        ''' with no validation of their content.
        ''' </summary>
        Public ReadOnly Property EvAnalysis0() As String
            Get
                Return Me._evAnalysis0
            End Get
        End Property

        Public ReadOnly Property EvAnalysis1() As String
            Get
                Return Me._evAnalysis1
            End Get
        End Property

        Public ReadOnly Property EvAnalysis2() As String
            Get
                Return Me._evAnalysis2
            End Get
        End Property

        Public ReadOnly Property EvAnalysis3() As String
            Get
                Return Me._evAnalysis3
            End Get
        End Property

        Public ReadOnly Property EvAnalysis4() As String
            Get
                Return Me._evAnalysis4
            End Get
        End Property

        Public ReadOnly Property EvAnalysis5() As String
            Get
                Return Me._evAnalysis5
            End Get
        End Property

        Public ReadOnly Property EvAnalysis6() As String
            Get
                Return Me._evAnalysis6
            End Get
        End Property

        Public ReadOnly Property EvAnalysis7() As String
            Get
                Return Me._evAnalysis7
            End Get
        End Property

        Public ReadOnly Property EvAnalysis8() As String
            Get
                Return Me._evAnalysis8
            End Get
        End Property

        Public ReadOnly Property EvAnalysis9() As String
            Get
                Return Me._evAnalysis9
            End Get
        End Property

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Backing fields default to String.Empty so a placeholder from EmptyEVTInfo, or an
        ''' instance whose XML failed to parse, still returns empty strings and False flags instead
        ''' of raising null errors.
        ''' </summary>
        Dim _eventType As String = String.Empty
        Dim _descriptn As String = String.Empty
        Dim _suspend As String = String.Empty
        Dim _nameEvValue0 As String = String.Empty
        Dim _nameEvValue1 As String = String.Empty
        Dim _nameEvValue2 As String = String.Empty
        Dim _nameEvValue3 As String = String.Empty
        Dim _nameEvValue4 As String = String.Empty
        Dim _nameEvValue5 As String = String.Empty
        Dim _nameEvValue6 As String = String.Empty
        Dim _nameEvValue7 As String = String.Empty
        Dim _nameEvValue8 As String = String.Empty
        Dim _nameEvValue9 As String = String.Empty
        Dim _nameEvDate1 As String = String.Empty
        Dim _nameEvDate2 As String = String.Empty
        Dim _nameEvDate3 As String = String.Empty
        Dim _nameEvDate4 As String = String.Empty
        Dim _nameEvDate5 As String = String.Empty
        Dim _nameEvDesc1 As String = String.Empty
        Dim _nameEvDesc2 As String = String.Empty
        Dim _nameEvDesc3 As String = String.Empty
        Dim _nameEvDesc4 As String = String.Empty
        Dim _nameEvDesc5 As String = String.Empty
        ''' <summary>
        ''' The four entry flags are stored as raw text and interpreted only by their Boolean
        ''' properties above.
        ''' </summary>
        Dim _assetEntry As String = String.Empty
        Dim _accountPerLine As String = String.Empty
        Dim _wrkLocationEntry As String = String.Empty
        Dim _documentEntry As String = String.Empty
        Dim _evAnalysis0 As String = String.Empty
        Dim _evAnalysis1 As String = String.Empty
        Dim _evAnalysis2 As String = String.Empty
        Dim _evAnalysis3 As String = String.Empty
        Dim _evAnalysis4 As String = String.Empty
        Dim _evAnalysis5 As String = String.Empty
        Dim _evAnalysis6 As String = String.Empty
        Dim _evAnalysis7 As String = String.Empty
        Dim _evAnalysis8 As String = String.Empty
        Dim _evAnalysis9 As String = String.Empty

        ''' <summary>
        ''' Supplies the event type code as the identity value the CSLA base class asks for, so two
        ''' instances with the same code share one identity.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _eventType
        End Function

        ''' <summary>
        ''' Orders by the trimmed event type against the trimmed text of the argument, using Visual
        ''' Basic string operators, so the ordering follows the project's Option Compare setting.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

            ' The argument is used only through its ToString text; passing Nothing raises an
            ' exception at this call.
            Dim targetinfo As String = IDObject.ToString
            Dim target As String = targetinfo.Trim

            ' Example: with _eventType " ABC" and target "ABD", "ABC" < "ABD", so -1 is returned;
            ' with target "ABC " trimmed to "ABC", the result is 0.
            If _eventType.Trim < target Then
                Return -1
            ElseIf _eventType.Trim > target Then
                Return 1
            Else
                Return 0
            End If

        End Function

#End Region

#Region " Implementation of IInfo  "

        ''' <summary>
        ''' Code is the trimmed event type, which EVTInfoList also uses as the dictionary key.
        ''' </summary>
        ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
            Get
                Return _eventType
            End Get
        End Property

        ''' <summary>
        ''' LookUp exposes the suspend value, not a second code.
        ''' </summary>
        ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
            Get
                Return _suspend
            End Get
        End Property

        ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property



#End Region

#Region " Constructors "
        '-----------------------------------------------------------------------------
        Public Sub InvalidateCache()

            ' Instance shortcut that clears the shared list and dictionary cached by EVTInfoList,
            ' so the next lookup refetches from the database.
            EVTInfoList.InvalidateCache()

        End Sub
        '-----------------------------------------------------------------------------
        Friend Shared Function GetEVTInfo(ByVal dr As velvatix_RFMSC) As EVTInfo

            ' Called by EVTInfoList.DataPortal_Fetch once per row returned by its query.
            Return New EVTInfo(dr)

        End Function

        ''' <summary>
        ''' Builds a placeholder carrying only the given code, with every other field empty and
        ''' every flag False; used when a lookup misses.
        ''' </summary>
        Friend Shared Function EmptyEVTInfo(Optional ByVal pEventType As String = "") As EVTInfo

            Dim ret As New EVTInfo

            With ret
                ._eventType = pEventType
            End With

            Return ret

        End Function

        Private Sub New(ByVal _row As velvatix_RFMSC)

            ' The key is trimmed before anything else, so it survives even if XML parsing fails
            ' below and matches lookups that pass unpadded codes.
            _eventType = _row.KEY_FIELDS.Trim
            Try
                ' Trailing padding is removed before parsing; an empty or malformed string makes
                ' XElement.Parse throw, which is caught below.
                Dim _strXml = _row.PSM_DATA.TrimEnd()
                Dim xProp = XElement.Parse(_strXml)
                ' The attribute axis yields Nothing for a missing attribute, and Nz is given
                ' String.Empty as its fallback before trimming.
                _descriptn = Nz(xProp.@_descriptn, String.Empty).Trim
                _suspend = Nz(xProp.@_suspend, String.Empty).Trim
                _nameEvValue0 = Nz(xProp.@_nameEvValue0, String.Empty).Trim
                _nameEvValue1 = Nz(xProp.@_nameEvValue1, String.Empty).Trim
                _nameEvValue2 = Nz(xProp.@_nameEvValue2, String.Empty).Trim
                _nameEvValue3 = Nz(xProp.@_nameEvValue3, String.Empty).Trim
                _nameEvValue4 = Nz(xProp.@_nameEvValue4, String.Empty).Trim
                _nameEvValue5 = Nz(xProp.@_nameEvValue5, String.Empty).Trim
                _nameEvValue6 = Nz(xProp.@_nameEvValue6, String.Empty).Trim
                _nameEvValue7 = Nz(xProp.@_nameEvValue7, String.Empty).Trim
                _nameEvValue8 = Nz(xProp.@_nameEvValue8, String.Empty).Trim
                _nameEvValue9 = Nz(xProp.@_nameEvValue9, String.Empty).Trim
                _nameEvDate1 = Nz(xProp.@_nameEvDate1, String.Empty).Trim
                _nameEvDate2 = Nz(xProp.@_nameEvDate2, String.Empty).Trim
                _nameEvDate3 = Nz(xProp.@_nameEvDate3, String.Empty).Trim
                _nameEvDate4 = Nz(xProp.@_nameEvDate4, String.Empty).Trim
                _nameEvDate5 = Nz(xProp.@_nameEvDate5, String.Empty).Trim
                _nameEvDesc1 = Nz(xProp.@_nameEvDesc1, String.Empty).Trim
                _nameEvDesc2 = Nz(xProp.@_nameEvDesc2, String.Empty).Trim
                _nameEvDesc3 = Nz(xProp.@_nameEvDesc3, String.Empty).Trim
                _nameEvDesc4 = Nz(xProp.@_nameEvDesc4, String.Empty).Trim
                _nameEvDesc5 = Nz(xProp.@_nameEvDesc5, String.Empty).Trim
                _assetEntry = Nz(xProp.@_assetEntry, String.Empty).Trim
                _accountPerLine = Nz(xProp.@_accountPerLine, String.Empty).Trim
                _wrkLocationEntry = Nz(xProp.@_wrkLocationEntry, String.Empty).Trim
                _documentEntry = Nz(xProp.@_documentEntry, String.Empty).Trim
                _evAnalysis0 = Nz(xProp.@_evAnalysis0, String.Empty).Trim
                _evAnalysis1 = Nz(xProp.@_evAnalysis1, String.Empty).Trim
                _evAnalysis2 = Nz(xProp.@_evAnalysis2, String.Empty).Trim
                _evAnalysis3 = Nz(xProp.@_evAnalysis3, String.Empty).Trim
                _evAnalysis4 = Nz(xProp.@_evAnalysis4, String.Empty).Trim
                _evAnalysis5 = Nz(xProp.@_evAnalysis5, String.Empty).Trim
                _evAnalysis6 = Nz(xProp.@_evAnalysis6, String.Empty).Trim
                _evAnalysis7 = Nz(xProp.@_evAnalysis7, String.Empty).Trim
                _evAnalysis8 = Nz(xProp.@_evAnalysis8, String.Empty).Trim
                _evAnalysis9 = Nz(xProp.@_evAnalysis9, String.Empty).Trim
            Catch ex As Exception
                ' The error is logged and construction continues, so the instance keeps its code
                ' and whatever fields were assigned before the failure.
                TextLogger.Log(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Private so instances come only from GetEVTInfo or EmptyEVTInfo.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods 
        End Sub

#End Region

    End Class


End Namespace
