' Holds read-only asset template records and a shared, cached list of them for the current
' business entity. ARTInfoList.DataPortal_Fetch reads the rows whose VELVATIX_TB is "ART" for that
' entity and turns each into an ARTInfo, whose constructor pulls most of its fields from XML
' attributes stored in PSM_DATA. Lookups such as GetARTInfo, GetDescription and ContainsCode go
' through GetARTInfoList, which reloads only when the cache is empty or the entity has changed.
' ARTInfo.GetNextAssetCode treats the asset code as a String.Format pattern and queries the
' database for the highest code already in use. TransferOut writes a range of templates to an XML
' file.
Option Explicit On

Imports System
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Csla.Validation
Imports velvatix.Helper

Namespace FA

    ''' <summary>
    ''' A (Read Only) light version of the ARTInfo business object
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class ARTInfo
        Inherits ReadOnlyBase(Of ARTInfo)
        Implements IComparable, IInfo

        ''' <summary>
        ''' The greedy ".+" followed by a lookahead for "{" captures everything before the last "{",
        ''' so "AB{0:0000}" gives the prefix "AB".
        ''' </summary>
        Public Const PrefixPattern = ".+(?={)"
        ''' <summary>
        ''' Captures the run of digits right after a colon, so "AB{0:0000}" gives "0000", a sequence
        ''' length of 4.
        ''' </summary>
        Public Const SequencePattern = "(?<=\:)[0-9]+"

#Region " Exposed Properties "

        Public ReadOnly Property AssetTemplate As String
            Get
                Return _assetTemplate
            End Get
        End Property
        ''' <summary>
        ''' Used by GetNextAssetCode as a String.Format pattern: a literal prefix, then a
        ''' placeholder such as "{0:0000}" whose digit count sets the sequence width.
        ''' </summary>
        Public ReadOnly Property AssetCode As String
            Get
                Return _assetCode
            End Get
        End Property

        Public ReadOnly Property Updated As String
            Get
                Return _updated
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property StartPerd As String
            Get
                Return _startPerd
            End Get
        End Property
        Public ReadOnly Property EndPerd As String
            Get
                Return _endPerd
            End Get
        End Property
        Public ReadOnly Property LastPerd As String
            Get
                Return _lastPerd
            End Get
        End Property
        Public ReadOnly Property BsAc As String
            Get
                Return _bsAc
            End Get
        End Property
        Public ReadOnly Property PlAc As String
            Get
                Return _plAc
            End Get
        End Property
        Public ReadOnly Property BaseMeth As String
            Get
                Return _baseMeth
            End Get
        End Property
        Public ReadOnly Property BasePerc As Decimal
            Get
                Return _basePerc
            End Get
        End Property
        Public ReadOnly Property BasePostFinVal As Decimal
            Get
                Return _basePostFinVal
            End Get
        End Property
        Public ReadOnly Property TableCode As String
            Get
                Return _tableCode
            End Get
        End Property
        Public ReadOnly Property TableCol As String
            Get
                Return _tableCol
            End Get
        End Property
        Public ReadOnly Property ConvCode As String
            Get
                Return _convCode
            End Get
        End Property
        Public ReadOnly Property OtherMeth As String
            Get
                Return _otherMeth
            End Get
        End Property
        Public ReadOnly Property OtherPerc As Decimal
            Get
                Return _otherPerc
            End Get
        End Property
        Public ReadOnly Property OtherPostFinVal As Decimal
            Get
                Return _otherPostFinVal
            End Get
        End Property
        Public ReadOnly Property OtherCode As String
            Get
                Return _otherCode
            End Get
        End Property
        Public ReadOnly Property OtherCol As String
            Get
                Return _otherCol
            End Get
        End Property
        Public ReadOnly Property AnalF0() As [String]
            Get
                Return _analF0
            End Get
        End Property

        ''' <summary>
        ''' Declared without a modifier, so this property and the other AnalF properties are Public,
        ''' the VB default for class members.
        ''' </summary>
        ReadOnly Property AnalF1() As [String]
            Get
                Return _analF1
            End Get
        End Property

        ReadOnly Property AnalF2() As [String]
            Get
                Return _analF2
            End Get
        End Property

        ReadOnly Property AnalF3() As [String]
            Get
                Return _analF3
            End Get
        End Property

        ReadOnly Property AnalF4() As [String]
            Get
                Return _analF4
            End Get
        End Property

        ReadOnly Property AnalF5() As [String]
            Get
                Return _analF5
            End Get
        End Property

        ReadOnly Property AnalF6() As [String]
            Get
                Return _analF6
            End Get
        End Property

        ReadOnly Property AnalF7() As [String]
            Get
                Return _analF7
            End Get
        End Property

        ReadOnly Property AnalF8() As [String]
            Get
                Return _analF8
            End Get
        End Property

        ReadOnly Property AnalF9() As [String]
            Get
                Return _analF9
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' CSLA uses this value as the object's identity, so two ARTInfo objects with the same
        ''' template compare as equal.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _assetTemplate
        End Function

        ''' <summary>
        ''' Return -1 if this object is less than the supplied value,
        ''' 0 if the two objects are equal
        ''' 1 if this object is greater than the supplied value
        ''' </summary>
        ''' <param name="IDObject"></param>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            ' IDObject must not be Nothing; both sides are trimmed, so " A1 " matches "A1".
            Dim otherId = IDObject.ToString()
            Dim paraStr As String = otherId.Trim
            ' Uses VB's string relational operators, so ordering follows the project's Option
            ' Compare setting.
            If _assetTemplate.Trim() < paraStr Then
                Return -1
            Else
                If _assetTemplate.Trim() > paraStr Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End Function

        ''' <summary>
        ''' Upper bound on the length of a generated asset code; it clamps the SQL substring length
        ''' and the final padded result.
        ''' </summary>
        Friend Const MaxLenOfAssetcode = 10

        ''' <summary>
        ''' Always returns the asset template. This is valid for the interface IInfo.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Code As String Implements IInfo.Code
            Get
                Return Me._assetTemplate
            End Get
        End Property

        ''' <summary>
        ''' Returns the lookup value of the template.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return Me._lookup
            End Get
        End Property

        ''' <summary>
        ''' Implements the Interface IInfo.Description which maps to ARTInfo.Name
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Description As String Implements IInfo.Description
            Get
                Return Me._name
            End Get
        End Property

        ''' <summary>
        ''' Example with asset code "AB{0:0000}" and an existing highest code "AB0042": prefix "AB",
        ''' sequence length 4, and the result is "AB0043". Any database or parsing failure is logged
        ''' and only the prefix is returned.
        ''' </summary>
        Public Function GetNextAssetCode() As String
            Dim assetPrefix As String = String.Empty
            Dim lActualSeq As Integer
            Dim seqPart As String
            Dim NextassetCode As String = String.Empty

            assetPrefix = Me.GetPrefix()
            lActualSeq = Me.SequenceLen
            ' Removing "{", "}" and "0:" leaves text as long as a real code: "AB{0:0000}" becomes
            ' "AB0000", length 6, which filters LEN([ASSET_CODE]).
            seqPart = Regex.Replace(_assetCode, "{|}|0\:", String.Empty).Trim() 'clean up the input string

            ' A pattern with no ":digits" part has length 0, so the prefix alone is returned with
            ' no query.
            If lActualSeq > 0 Then
                ' With prefix "AB" and 4 digits this is min(6, 10) = 6 characters compared by the
                ' LIKE.
                Dim lNewLen As Integer = Math.Min(Len(assetPrefix) + lActualSeq, MaxLenOfAssetcode)
                ' Builds one "[0-9]" per sequence digit, which T-SQL LIKE reads as a single digit
                ' each; 4 digits give "[0-9][0-9][0-9][0-9]".
                Dim strWildcard As String = "".PadRight(lActualSeq, "X"c).Replace("X", "[0-9]")
                Try
                    ' Single quotes are doubled in both embedded values so they stay inside their
                    ' SQL string literals; rows are limited to the current business entity.
                    Dim rawCode As String = SQLCommander.GetScalarString("SELECT MAX([ASSET_CODE]) FROM SSRFFVR WHERE [SUN_DB] = '" &
                                                                         Replace(Context.velvatixContext.CurrentBECode(), "'", "''") &
                                                                         "' AND LEN([ASSET_CODE])=" &
                                                                         seqPart.Length &
                                                                         " AND SUBSTRING([ASSET_CODE],1," &
                                                                         lNewLen &
                                                                         ") LIKE '" &
                                                                         Replace(assetPrefix & strWildcard, "'", "''") &
                                                                         "'",
                                                                         String.Empty
                                                                        )
                    ' Strips the leading prefix so that only the numeric tail is left: "AB0042"
                    ' becomes "0042".
                    Dim rawCodeSeq As String = Regex.Replace(rawCode, "^" & assetPrefix, String.Empty)
                    ' Takes the first digit run and adds one: "0042" gives 42 + 1 = 43.
                    Dim lNewSeq As Decimal = StrUtilities.Nz(Regex.Match(rawCodeSeq, "[0-9]+").Value, 0).ToDecimal() + 1
                    ' Formats the new number back through the pattern, so 43 with "AB{0:0000}"
                    ' gives "AB0043".
                    NextassetCode = String.Format(_assetCode, lNewSeq)
                Catch ex As Exception
                    TextLogger.Log(ex)
                    NextassetCode = assetPrefix
                End Try
            Else
                NextassetCode = assetPrefix
            End If

            ' Fitted to MaxLenOfAssetcode with space padding and then trimmed, so the result never
            ' carries trailing pad spaces.
            Return StrUtilities.FitRight(NextassetCode, MaxLenOfAssetcode, " "c).Trim()
        End Function

        Friend Function GetPrefix() As String
            ' Returns an empty string when the pattern has no "{".
            Return Regex.Match(_assetCode, ARTInfo.PrefixPattern).Value
        End Function

        ''' <summary>
        ''' Returns the number of digits after the colon, or 0 when the pattern has none.
        ''' </summary>
        Friend Function SequenceLen() As Integer
            Dim sequence As String = Regex.Match(_assetCode, ARTInfo.SequencePattern).Value

            If Not String.IsNullOrEmpty(sequence) Then
                Return Len(sequence)
            End If
            Return 0
        End Function
#End Region

        Public Sub InvalidateCache()
            ' Clears the shared list cache, so the next ARTInfoList.GetARTInfoList call reloads
            ' from the database.
            velvatix.BO.FA.ARTInfoList.InvalidateCache()
        End Sub

        Friend Shared Function GetARTInfo(dr As velvatix_RFMSC) As ARTInfo
            Return New ARTInfo(dr)
        End Function

        ''' <summary>
        ''' Builds a placeholder with only the template set and every other field at its default;
        ''' lookups return it when nothing matches.
        ''' </summary>
        Friend Shared Function EmptyARTInfo(Optional pAssetTemplate As String = "") As ARTInfo
            Return (New ARTInfo With {._assetTemplate = pAssetTemplate})
        End Function

        ''' <summary>
        ''' The key, lookup and update values come straight from row columns; the rest are XML
        ''' attributes of PSM_DATA whose names match the field names. Missing attributes become
        ''' empty strings or zero.
        ''' </summary>
        Private Sub New(ByVal _ART As velvatix_RFMSC)
            _assetTemplate = _ART.KEY_FIELDS.TrimEnd()
            _lookup = _ART.LOOKUP.TrimEnd()
            _updated = _ART.UPDATED.TrimEnd()
            ' If parsing or a conversion fails, the error is logged and the object is still built;
            ' fields not yet assigned keep their defaults.
            Try
                Dim aXMLTrn As XElement = XElement.Parse(_ART.PSM_DATA.TrimEnd())
                _assetCode = StrUtilities.Nz(aXMLTrn.@_assetCode, String.Empty).TrimEnd

                _name = StrUtilities.Nz(aXMLTrn.@_name, String.Empty).TrimEnd
                _startPerd = StrUtilities.Nz(aXMLTrn.@_startPerd, String.Empty).TrimEnd
                _endPerd = StrUtilities.Nz(aXMLTrn.@_endPerd, String.Empty).TrimEnd
                _lastPerd = StrUtilities.Nz(aXMLTrn.@_lastPerd, String.Empty).TrimEnd
                _bsAc = StrUtilities.Nz(aXMLTrn.@_bsAc, String.Empty).TrimEnd
                _plAc = StrUtilities.Nz(aXMLTrn.@_plAc, String.Empty).TrimEnd
                _baseMeth = StrUtilities.Nz(aXMLTrn.@_baseMeth, String.Empty).TrimEnd
                ' The trimmed text is converted to Decimal on assignment. A non-numeric attribute
                ' throws here and skips all later fields through the Catch.
                _basePerc = StrUtilities.Nz(aXMLTrn.@_basePerc, 0).TrimEnd
                _basePostFinVal = StrUtilities.Nz(aXMLTrn.@_basePostFinVal, 0).TrimEnd
                _tableCode = StrUtilities.Nz(aXMLTrn.@_tableCode, String.Empty).TrimEnd
                _tableCol = StrUtilities.Nz(aXMLTrn.@_tableCol, String.Empty).TrimEnd
                _convCode = StrUtilities.Nz(aXMLTrn.@_convCode, String.Empty).TrimEnd
                _otherMeth = StrUtilities.Nz(aXMLTrn.@_otherMeth, String.Empty).TrimEnd
                _otherPerc = StrUtilities.Nz(aXMLTrn.@_otherPerc, 0).TrimEnd
                _otherPostFinVal = StrUtilities.Nz(aXMLTrn.@_otherPostFinVal, 0).TrimEnd
                _otherCode = StrUtilities.Nz(aXMLTrn.@_otherCode, String.Empty).TrimEnd
                _otherCol = StrUtilities.Nz(aXMLTrn.@_otherCol, String.Empty).TrimEnd

                _analF0 = StrUtilities.Nz(aXMLTrn.@_analF0, String.Empty).TrimEnd
                _analF1 = StrUtilities.Nz(aXMLTrn.@_analF1, String.Empty).TrimEnd
                _analF2 = StrUtilities.Nz(aXMLTrn.@_analF2, String.Empty).TrimEnd
                _analF3 = StrUtilities.Nz(aXMLTrn.@_analF3, String.Empty).TrimEnd
                _analF4 = StrUtilities.Nz(aXMLTrn.@_analF4, String.Empty).TrimEnd
                _analF5 = StrUtilities.Nz(aXMLTrn.@_analF5, String.Empty).TrimEnd
                _analF6 = StrUtilities.Nz(aXMLTrn.@_analF6, String.Empty).TrimEnd
                _analF7 = StrUtilities.Nz(aXMLTrn.@_analF7, String.Empty).TrimEnd
                _analF8 = StrUtilities.Nz(aXMLTrn.@_analF8, String.Empty).TrimEnd
                _analF9 = StrUtilities.Nz(aXMLTrn.@_analF9, String.Empty).TrimEnd

            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        End Sub

#Region "Parameters"
        Private _assetTemplate As [String] = String.Empty

        Private _assetCode As [String] = String.Empty
        Private _lookup As [String] = String.Empty
        Private _updated As [String] = String.Empty
        Private _name As [String] = String.Empty
        Private _startPerd As [String] = String.Empty
        Private _endPerd As [String] = String.Empty
        Private _lastPerd As [String] = String.Empty
        Private _bsAc As [String] = String.Empty
        Private _plAc As [String] = String.Empty
        Private _baseMeth As [String] = String.Empty
        Private _basePerc As [Decimal]
        Private _basePostFinVal As [Decimal]
        Private _tableCode As [String] = String.Empty
        Private _tableCol As [String] = String.Empty
        Private _convCode As [String] = String.Empty
        Private _otherMeth As [String] = String.Empty
        Private _otherPerc As [Decimal]
        Private _otherPostFinVal As [Decimal]
        Private _otherCode As [String] = String.Empty
        Private _otherCol As [String] = String.Empty
        Private _analF0 As [String] = String.Empty
        Private _analF1 As [String] = String.Empty
        Private _analF2 As [String] = String.Empty
        Private _analF3 As [String] = String.Empty
        Private _analF4 As [String] = String.Empty
        Private _analF5 As [String] = String.Empty
        Private _analF6 As [String] = String.Empty
        Private _analF7 As [String] = String.Empty
        Private _analF8 As [String] = String.Empty
        Private _analF9 As [String] = String.Empty
#End Region

        ''' <summary>
        ''' The private constructor forces creation through GetARTInfo, EmptyARTInfo or object
        ''' initializers inside the class.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub
    End Class

    ''' <summary>
    ''' (Read Only) List of ARTInfo objects
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class ARTInfoList
        Inherits ReadOnlyListBase(Of ARTInfoList, ARTInfo)

        ''' <summary>
        ''' Table code that selects this record type in DataPortal_Fetch and is used as the resource
        ''' key for the item name in validation messages.
        ''' </summary>
        Private Const _SUNTB As String = "ART"

#Region " Business Methods "

        ''' <summary>
        ''' Shared cache for the whole process; _DTB records the business entity it was loaded for,
        ''' and _lockObj serialises reloads.
        ''' </summary>
        Private Shared _list As ARTInfoList
        Private Shared _DTB As String = String.Empty
        Private Shared _lockObj As Object = New Object

#End Region

        ''' <summary>
        ''' Returns the number of rows written. Templates are chosen from the cached list by an
        ''' inclusive string range on Code, and each one is loaded in full through ART.GetBO.
        ''' </summary>
        Public Shared Function TransferOut(Code_From As String, Code_To As String, FileName As String) As Integer

            Dim tmpInfo As ARTInfo
            Dim returnDT As New DataTable(GetType(ART).ToString())
            Dim adap As New ObjectAdapter()
            For Each tmpInfo In GetARTInfoList()
                Dim InRange As Boolean = tmpInfo.Code >= Code_From AndAlso tmpInfo.Code <= Code_To
                If InRange Then adap.Fill(returnDT, ART.GetBO(tmpInfo.ToString()))
            Next
            'Remove not necessary and error columns added by the business object base
            Try
                ' Remove throws on a missing column, and the empty Catch then skips any removals
                ' still to come.
                returnDT.Columns.Remove("IsNew")
                returnDT.Columns.Remove("IsValid")
                returnDT.Columns.Remove("IsSavable")
                returnDT.Columns.Remove("IsDeleted")
                returnDT.Columns.Remove("IsDirty")
                returnDT.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception
            End Try

            'Set the Columncollection Mapping mode to Attribute
            For Each c As DataColumn In returnDT.Columns
                ' Attribute mapping makes WriteXml write each column as an XML attribute of the
                ' row element instead of a child element.
                c.ColumnMapping = MappingType.Attribute
            Next

            'Write the DataTable into an Xml-File
            returnDT.WriteXml(FileName)
            Return returnDT.Rows.Count
        End Function

        Private Sub New()
            ' Runs when the data portal creates the list, so the fetch below filters by the entity
            ' that is current at that moment.
            _DTB = Context.velvatixContext.CurrentBECode()
        End Sub

        ''' <summary>
        ''' Never returns Nothing: it returns either the cached match or a placeholder whose
        ''' template is pAssetCode.
        ''' </summary>
        Public Shared Function GetARTInfo(pAssetCode As String) As ARTInfo
            Dim aART As ARTInfo = ARTInfo.EmptyARTInfo(pAssetCode)

            ContainsCode(pAssetCode, aART)
            Return aART
        End Function

        Public Shared Function GetDescription(pAssetCode As String) As String
            ' Returns an empty string for unknown codes, because the placeholder's name is empty.
            Return GetARTInfo(pAssetCode).Description
        End Function

        Public Shared Function GetARTInfoList() As ARTInfoList
            ' Fast path without locking: the cached list is reused only while the current business
            ' entity is the one it was loaded for.
            If Not _list Is Nothing AndAlso _DTB = Context.velvatixContext.CurrentBECode() Then Return _list
            SyncLock _lockObj
                _DTB = Context.velvatixContext.CurrentBECode()
                ' Reloads the list and replaces the cache inside the lock; a change of entity
                ' always leads here.
                _list = DataPortal.Fetch(Of ARTInfoList)(New FilterCriteria)
            End SyncLock
            Return _list
        End Function

        Public Shared Sub InvalidateCache()
            ' Only drops the reference; the reload happens lazily on the next GetARTInfoList call.
            _list = Nothing
        End Sub

        ''' <summary>
        ''' Scans the cached list in order and stops at the first entry whose trimmed template
        ''' equals the trimmed code. RetInfo receives either that entry or a placeholder.
        ''' </summary>
        Public Shared Function ContainsCode(pAssetCode As String, Optional ByRef RetInfo As ARTInfo = Nothing) As Boolean
            Dim aART As ARTInfo = ARTInfo.EmptyARTInfo(pAssetCode)
            Dim searchResult = From ARTs In GetARTInfoList()
                               Where ARTs.CompareTo(pAssetCode) = 0

            For Each aTrans In searchResult
                RetInfo = aTrans
                Return True
            Next
            RetInfo = aART
            Return False
        End Function
        ''' <summary>
        ''' CSLA rule handler: it reads the property named by e.PropertyName through late binding.
        ''' An empty value passes, so the rule only checks codes that have been entered.
        ''' </summary>
        Public Shared Function ContainsCode(Target As Object, e As RuleArgs) As Boolean
            Dim assetcode As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
            If String.IsNullOrEmpty(assetcode) Then Return True

            If ContainsCode(assetcode) Then
                Return True
            Else
                ' The localized "NOSUCHITEM" text is filled with the localized table name and the
                ' missing code.
                e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr(_SUNTB), assetcode)
                Return False
            End If
        End Function
        ''' <summary>
        ''' The list is unlocked and change notifications are off while rows are added, then both
        ''' are restored so callers see a read-only list.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As FilterCriteria)
            Me.RaiseListChangedEvents = False
            Me.IsReadOnly = False
            Using cm = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Selects only this entity's rows for table "ART"; _DTB must already be set by the
                ' constructor or by GetARTInfoList.
                Dim result = From row In cm.DataContext.velvatix_RFMSCs
                             Where row.VELVATIX_DB = _DTB AndAlso row.VELVATIX_TB = _SUNTB
                             Select row

                Dim aARTInfo As ARTInfo

                For Each row As velvatix_RFMSC In result
                    aARTInfo = ARTInfo.GetARTInfo(row)
                    Me.Add(aARTInfo)
                Next
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Carries no filter values; it only lets DataPortal.Fetch route to DataPortal_Fetch, and
        ''' it must be serializable to travel through the data portal.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
            Public Sub New()
            End Sub
        End Class

    End Class


End Namespace
