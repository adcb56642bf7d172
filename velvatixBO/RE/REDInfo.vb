' Loads one set of quote and invoice settings for the current BE code from a row in
' velvatix_RFMSCs, reading them from XML attributes on that row's PSM_DATA. The object is cached
' in shared fields keyed by BE code. GetREDInfo is the entry point: it stores the current BE code
' in _DTB before calling DataPortal.Fetch, because DataPortal_Fetch filters on _DTB rather than on
' the empty Criteria. GetNextProfNo takes the prefix and digit count from the _proformaSeq format
' string, then finds the highest matching PROFORMA_NO in that BE's SIMFHDR table and adds one.
Imports Csla
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.StrUtilities
Imports System.Xml.Linq

Namespace RE
    ''' <summary>
    ''' Class REDInfo.
    ''' </summary>
    <Serializable()> _
    Public Class REDInfo
        Inherits ReadOnlyBase(Of REDInfo)
        Implements System.IComparable

        ''' <summary>
        ''' Greedy match up to the last "{" in the format string, so "PF{0:0000}" yields the prefix
        ''' "PF".
        ''' </summary>
        Public Const PrefixPattern As String = ".+(?={)"
        ''' <summary>
        ''' Digits that directly follow a colon, so "PF{0:0000}" yields "0000", which GetNextProfNo
        ''' uses as a sequence length of 4.
        ''' </summary>
        Public Const SequencePattern As String = "(?<=\:)[0-9]+"

        ' Lenght of Proforma no in DB
        Private Const MaxLenOfProfNo As Integer = 15


#Region " Read Info "
        ' Update Currency Conversion Rate (Y)
        Private _updateConvRate As String = String.Empty

        ' Copy Invoice to CommonJackdaw file (Y)
        Private _proformaInterface As String = String.Empty
        Private _saleInvInterface As String = String.Empty
        Private _cjInterface As String = String.Empty

        ''' <summary>
        ''' Used as a composite format string with the sequence number as argument {0}, for example
        ''' "PF{0:0000}".
        ''' </summary>
        Private _proformaSeq As String = String.Empty
        Private _invPrefix As String = String.Empty

        ''' <summary>
        ''' The Show flags start as "Y", so they read True when no settings row exists for the BE
        ''' code.
        ''' </summary>
        Private _showFeatures As String = "Y"
        Private _showImages As String = "Y"
        Private _showRooms As String = "Y"
        Private _showEvents As String = "Y"


        Private _redExtDesc0 As String = String.Empty
        Private _redExtDate0 As String = String.Empty


        ' Update Currency Conversion Rate (Y)
        Public ReadOnly Property UpdateConvRate() As Boolean
            Get
                ' The comparison ignores case, and any value other than "Y", including empty,
                ' gives False.
                Return _updateConvRate.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ' Copy Invoice to Another Interface File
        Public ReadOnly Property ProformaInterface() As String
            Get
                Return _proformaInterface
            End Get
        End Property

        Public ReadOnly Property SaleInvInterface() As String
            Get
                Return _saleInvInterface
            End Get
        End Property

        Public ReadOnly Property CjInterface() As String
            Get
                Return _cjInterface
            End Get
        End Property

        ' Proforma Invoice No. Sequence
        Public ReadOnly Property ProformaSeq() As String
            Get
                Return _proformaSeq
            End Get
        End Property

        ' Invoice Numer Sequence & Prefix
        Public ReadOnly Property InvPrefix() As String
            Get
                Return _invPrefix
            End Get
        End Property


        ' Show Features on Quotes
        Public ReadOnly Property ShowFeatures() As Boolean
            Get
                Return _showFeatures.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ' Show Images on Quote
        Public ReadOnly Property ShowImages() As Boolean
            Get
                Return _showImages.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ' Show Rooms on Quote
        Public ReadOnly Property ShowRooms() As Boolean
            Get
                Return _showRooms.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ' Show Events on Quote
        Public ReadOnly Property ShowEvents() As Boolean
            Get
                Return _showEvents.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ' Default Desc0 in Simfdet Table
        Public ReadOnly Property RedExtDesc0() As String
            Get
                Return _redExtDesc0
            End Get
        End Property

        ' Default Date0 in Simfdet Table
        Public ReadOnly Property RedExtDate0() As String
            Get
                Return _redExtDate0
            End Get
        End Property

        ''' <summary>
        ''' Return the next proforma number
        ''' </summary>
        Public Function GetNextProfNo() As String

            Dim sNewProforNo As String = String.Empty
            Dim sPrefix As String
            Dim nSeqLen As Integer

            sPrefix = GetPrefix()
            nSeqLen = SequenceLen()

            If nSeqLen > 0 Then
                ' Sequence could be exceeded Lenght of Proforma no
                Dim ProfNoSubstringLen As Integer = Math.Min(Len(sPrefix) + nSeqLen, MaxLenOfProfNo)
                ' Builds one SQL LIKE character class per sequence digit, so a length of 4 gives
                ' "[0-9][0-9][0-9][0-9]".
                Dim PatSeq As String = "".PadRight(nSeqLen, "X"c).Replace("X", "[0-9]")

                Try
                    ' The BE code is appended to the table name, and only the first
                    ' ProfNoSubstringLen characters are matched. With prefix "PF" and 4 digits,
                    ' SUBSTRING(...,1,6) LIKE 'PF[0-9][0-9][0-9][0-9]'.
                    Dim sScript As String = _
                            <Script>SELECT MAX(PROFORMA_NO) FROM SIMFHDR<%= velvatixContext.CurrentBECode() %> 
                                      WHERE SUBSTRING([PROFORMA_NO],1,<%= ProfNoSubstringLen %>) LIKE '<%= sPrefix & PatSeq %>'
                                  </Script>.Value
                    Dim sMostRecent As String = SQLCommander.GetScalarString(sScript, "")
                    ' 2007.02 - 00012
                    Dim sPatXSeq As String = System.Text.RegularExpressions.Regex.Replace(sMostRecent, "^" + sPrefix, String.Empty)
                    ' The prefix is removed and then the first run of digits is taken. "PF0012"
                    ' gives 12 + 1 = 13, and Nz receives "0" as the fallback for an empty match.
                    Dim nSeqNo As Integer = CType(Nz(Regex.Match(sPatXSeq, "[0-9]+").Value, CStr(0)), Integer) + 1

                    ' Formatting 13 with "PF{0:0000}" gives "PF0013".
                    sNewProforNo = String.Format(Me._proformaSeq, nSeqNo)

                Catch ex As Exception
                    ' The exception is logged and then rethrown, so callers still see the failure.
                    TextLogger.Log(ex)
                    Throw
                End Try
            Else
                ' When the format has no ":digits" part, no query runs and the prefix alone is the
                ' number.
                sNewProforNo = sPrefix
            End If

            ' The result goes through FitRight with the 15-character column width and space
            ' padding, then is trimmed.
            Return FitRight(sNewProforNo, MaxLenOfProfNo, " "c).Trim

        End Function

        Private Function GetPrefix() As String
            Dim sPrefix As String

            ' Returns an empty string when _proformaSeq contains no "{".
            sPrefix = Regex.Match(Me._proformaSeq, REDInfo.PrefixPattern).Value
            Return sPrefix

        End Function

        Private Function SequenceLen() As Integer
            Dim sSeqPart As String

            sSeqPart = Regex.Match(Me._proformaSeq, REDInfo.SequencePattern).Value

            If Not String.IsNullOrEmpty(sSeqPart) Then
                Return Len(sSeqPart)
            Else
                Return 0
            End If

        End Function

#End Region

        ''' <summary>
        ''' Returns a constant, so every REDInfo instance has the same identity value.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return "REDInfo"
        End Function

#Region " Cache "

        ''' <summary>
        ''' The BE code used for the cached object, and also the filter DataPortal_Fetch reads.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' One instance is shared by the whole process, not one per BE code, so switching BE codes
        ''' forces a refetch.
        ''' </summary>
        Private Shared _info As REDInfo = Nothing

        ' Invalidate the current cache
        Public Shared Sub InvalidateCache()
            ' Only the object is cleared and _DTB is kept, so the next GetREDInfo call refetches
            ' for the current BE code.
            _info = Nothing
        End Sub

        ' Retrieve REDInfo from Cache 
        Public Shared Function GetREDInfo() As REDInfo

            Dim bNeedRefresh As Boolean

            ' Cache code is included here
            bNeedRefresh = _info Is Nothing OrElse Not _DTB.Equals(velvatixContext.CurrentBECode)
            ' Cache code ends

            If bNeedRefresh Then
                ' Update _DTB
                _DTB = velvatixContext.CurrentBECode
                ' If Fetch throws, _info stays Nothing, so the next call retries instead of
                ' returning the object for the previous BE code.
                _info = Nothing

                ' Call the Fetch()
                _info = Csla.DataPortal.Fetch(Of REDInfo)(New Criteria())
            End If

            ' Returns the shared instance, so repeated calls for the same BE code get the same
            ' object.
            Return _info

        End Function

        ' Create an instance only
        Private Sub New()
            ' Empty Creator force using Factory
            _dictionary = New Dictionary(Of String, String)
        End Sub

#End Region

        ''' <summary>
        ''' Created in the constructor and cleared for each fetched row.
        ''' </summary>
        Dim _dictionary As Dictionary(Of String, String)

#Region " Factory Methods "

        ''' <summary>
        ''' Invoked through DataPortal.Fetch. The criteria argument carries nothing, so _DTB must be
        ''' set first, as GetREDInfo does.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            ' RFMSC-40 Should be at the same Branch as Facet (DTB)
            Dim ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()

            Using (ctx)

                ' The same BE code must match both VELVATIX_DB and KEY_FIELDS. Take 1 means the
                ' loop body runs at most once. With no row, every field keeps its initial value,
                ' so the Show flags stay "Y".
                Dim red = From _RED In ctx.DataContext.velvatix_RFMSCs _
                            Where (_RED.VELVATIX_DB = REDInfo._DTB) _
                                  AndAlso (_RED.VELVATIX_TB = "ZRE") _
                                  AndAlso (_RED.KEY_FIELDS = REDInfo._DTB) _
                            Take 1

                For Each _RED As velvatix_RFMSC In red
                    ' Populate the Dictionary
                    Dim sXmlData As String = _RED.PSM_DATA.TrimEnd()
                    _dictionary.Clear()

                    Try
                        ' Settings are attributes on the root element, named exactly like the
                        ' fields, for example _proformaSeq="PF{0:0000}".
                        Dim data = XElement.Parse(sXmlData)
                        Me._proformaInterface = DNz(data.@_proformaInterface, String.Empty).Trim
                        Me._saleInvInterface = DNz(data.@_saleInvInterface, String.Empty).Trim
                        Me._cjInterface = DNz(data.@_cjInterface, String.Empty).Trim

                        Me._proformaSeq = DNz(data.@_proformaSeq, String.Empty).Trim
                        Me._invPrefix = DNz(data.@_invPrefix, String.Empty).Trim
                        Me._updateConvRate = DNz(data.@_updateConvRate, String.Empty).Trim
                        ' When an attribute is absent, String.Empty is the fallback. An empty flag
                        ' makes its Show property False, unlike the no-row case where the flags
                        ' keep "Y".
                        Me._showEvents = DNz(data.@_showEvents, String.Empty).Trim
                        Me._showFeatures = DNz(data.@_showFeatures, String.Empty).Trim
                        Me._showRooms = DNz(data.@_showRooms, String.Empty).Trim
                        Me._showImages = DNz(data.@_showImages, String.Empty).Trim

                        Me._redExtDesc0 = DNz(data.@_redExtDesc0, String.Empty).Trim
                        Me._redExtDate0 = DNz(data.@_redExtDate0, String.Empty).Trim
                    Catch ex As Exception
                        ' Parse errors are logged and swallowed, so the fetch still returns an
                        ' object holding the initial field values.
                        TextLogger.Log(ex)
                    End Try

                Next

            End Using
        End Sub

        ''' <summary>
        ''' Every comparison returns 0, so all instances sort as equal. A Nothing argument throws on
        ''' ToString.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim tmp As String = IDObject.ToString
            Return 0
        End Function


#Region "Criteria"
        ''' <summary>
        ''' Carries no data, and the fetch filter comes from the shared _DTB instead.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            ' In using one can add more properties to define criteria
        End Class
#End Region
#End Region
    End Class

End Namespace
