' Read-only, serializable summary of one DDB template row, built from a SafeDataReader by the
' private row constructor or as a placeholder by EmptyDDBInfo. The row constructor takes the
' database and version columns directly. It cuts owner, share flag and data access group out of
' LOOKUP through ClassSchema(Of DDB), and reads suspend flag, entity pattern, description, group
' and settings from the compressed XML in PSM_DATA. Its identity is the trimmed "database:page"
' string from GetIdValue, which CompareTo parses back, so ids built elsewhere must keep that form.
' DDBInfoList decides visibility from Owner, Share, DataAccessGroup and RegexEntities.
#Region " Namespaces "
Imports System
Imports System.Xml.Linq
Imports System.Linq
Imports System.Data
Imports System.Text
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports System.Text.RegularExpressions

Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.Gadget

#End Region

Namespace Gadget
    <Serializable()> _
    Public Class DDBInfo
        Inherits ReadOnlyBase(Of DDBInfo)
        Implements IComparable
        Implements IInfo
        Implements IGalleryItem
        Implements IInfoStatus

#Region "Attributes"
        Private _owner As String = String.Empty
        Private _dag As String = String.Empty
        Private _share As String = String.Empty
        Private _database As String = String.Empty
        ''' <summary>
        ''' Pattern that DDBInfoList matches the current BE code against; read from the _entities
        ''' element of PSM_DATA, and RegexEntities substitutes a pattern when it is empty.
        ''' </summary>
        Private _entities As String = String.Empty
        Private _ddbPage As String = String.Empty
        Private _settings As String = String.Empty
        Private _updated As SmartDate
        ''' <summary>
        ''' Status code read from the _suspend attribute of PSM_DATA; Status maps "S" and "C" and
        ''' treats anything else as 0.
        ''' </summary>
        Private _suspend As String = String.Empty
        Private _description As String = String.Empty
        Private _group As String = String.Empty
#End Region

#Region "Properties"
        ''' <summary>
        ''' OWNER Field in _DDB Template
        ''' </summary>
        Public ReadOnly Property Owner() As String
            Get
                Return _owner
            End Get
        End Property

        ''' <summary>
        ''' Data access group of the template
        ''' </summary>
        Public ReadOnly Property DataAccessGroup() As String
            Get
                Return _dag
            End Get
        End Property

        ''' <summary>
        ''' True when the template is shared with other users
        ''' </summary>
        Public ReadOnly Property Share() As Boolean
            Get
                ' Only "Y", in any letter case, counts as shared; an empty or other value gives
                ' False, which includes placeholders from EmptyDDBInfo.
                Return _share.Equals("Y", System.StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' The database of the data-entry section
        ''' </summary>
        Public ReadOnly Property Database() As String
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property Entities As String
            Get
                Return _entities
            End Get
        End Property

        ''' <summary>
        ''' if entities is empty then a pattern that matches the database exactly.
        ''' </summary>
        Public ReadOnly Property RegexEntities As String
            Get
                ' With no entity pattern, an anchored pattern of the trailing-trimmed database is
                ' returned, so a database of "ABC  " yields "^ABC$", a pattern for the whole
                ' string ABC.
                If String.IsNullOrEmpty(_entities) Then
                    Return String.Format("^{0}$", _database.TrimEnd())
                End If
                Return _entities
            End Get
        End Property

        ''' <summary>
        ''' The foreign key value to link to _DDB record.
        ''' </summary>
        Public ReadOnly Property DdbPage() As String
            Get
                Return _ddbPage
            End Get
        End Property

        Public ReadOnly Property Settings() As String
            Get
                Return _settings
            End Get
        End Property
        ''' <summary>
        ''' Modified date
        ''' </summary>
        Public ReadOnly Property Updated() As String
            Get
                Return _updated.Text
            End Get
        End Property

        ''' <summary>
        ''' Suspend flag of the template
        ''' </summary>
        Public ReadOnly Property Suspend() As String
            Get
                Return _suspend
            End Get
        End Property
#End Region

#Region "Overide methods"
        Protected Overrides Function GetIdValue() As Object
            ' Both parts are trimmed, so database "ABC " with page " 12" gives "ABC:12"; CSLA's
            ' ReadOnlyBase uses this id for Equals and ToString, which DDBInfoList relies on in
            ' Contains, ContainsID and TransferOut.
            Return String.Format("{0}:{1}", _database.Trim, _ddbPage.Trim)
        End Function
#End Region

#Region "IComparable interface"
        ''' <summary>
        ''' When user want to find an item in Collection object
        ''' ArrInfo.IndexOf(pArrId)
        ''' Must override method Equal()
        ''' </summary>
        ''' <param name="IDObject">ID is a ArrId combination of many Key together ex: 1:2</param>
        ''' <remarks></remarks>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim strID As String = IDObject.ToString
            ' The pattern matches the text before the first colon and each run after a colon, so
            ' "ABC:12" gives "ABC" then "12"; an id without a colon gives one match, and the
            ' Item(1) read below throws.
            Dim mycoll As MatchCollection = Regex.Matches(strID, "(?<=[\:])[^\:]*|^[^\:]*")
            Dim _tranCode As String = mycoll.Item(0).Value.Trim
            Dim _arrayId As Integer = StrUtilities.Nz(mycoll.Item(1).Value.Trim, 0)
            Dim Ret As Integer

            ' Database is ordered first as text and the page only breaks ties, compared as
            ' integers: for an item with database "ABC" and page "7", id "ABC:12" gives a negative
            ' result from the page step.
            Ret = _database.Trim.CompareTo(_tranCode)
            If Not Ret = 0 Then Return Ret
            Ret = _ddbPage.ToInteger.CompareTo(_arrayId)
            Return Ret
        End Function
#End Region

#Region "IInfo Interface"
        ''' <summary>
        ''' The foreign key value to link to _DDB record.
        ''' </summary>
        Public ReadOnly Property Code As String Implements IInfo.Code
            Get
                Return _ddbPage
            End Get
        End Property

        ''' <summary>
        ''' OWNER Field in _DDB Template
        ''' </summary>
        Public ReadOnly Property LookUp As String Implements IInfo.LookUp
            Get
                Return _owner
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IInfo.Description
            Get
                Return _description
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Clears both cached lists held by DDBInfoList, not only the one this item came from; the
        ''' next getter call refetches.
        ''' </summary>
        Public Sub InvalidateCache()
            DDBInfoList.InvalidateCache()
        End Sub


#Region " Factory Methods "

        Friend Shared Function GetDDBInfo(ByVal dr As SafeDataReader) As DDBInfo
            'instantiate a new instance of the ddb
            'the DB record at the current item
            Return New DDBInfo(dr)
        End Function

        ''' <summary>
        ''' Placeholder with no row behind it. Its database is the current BE code, so its id is
        ''' "BE:page" and fits ContainsID. Every other field keeps its empty default, giving Share
        ''' False and Status 0.
        ''' </summary>
        Friend Shared Function EmptyDDBInfo(Optional ByVal pOwner As String = "",
                              Optional ByVal pDdbPage As String = "") As DDBInfo
            Dim info = New DDBInfo
            With info
                ._owner = pOwner
                ._ddbPage = pDdbPage
                ._database = Context.velvatixContext.CurrentBECode
            End With
            Return info
        End Function

#End Region

#Region " Properties "
        ''' <summary>
        ''' VELVATIX_TB of the row; DDBInfoList's fetch only loads "DDB" and "DD4" rows, and
        ''' placeholders leave it empty.
        ''' </summary>
        Public ReadOnly Property Version As String
            Get
                Return _version
            End Get
        End Property

        ''' <summary>
        ''' Holds the row's VELVATIX_TB value.
        ''' </summary>
        Dim _version As String = String.Empty
#End Region

#Region " Data Access "
        ''' <summary>
        ''' Copy data Values of the current SafeDataReader record into the Class's Attributes
        ''' </summary>
        Private Sub New(ByVal _row As SafeDataReader)
            ' Owner, share flag and data access group are not separate columns; they are cut out
            ' of LOOKUP through the DDB class schema by field name.
            Dim _lookup As String = _row.GetString("LOOKUP").TrimEnd
            _database = _row.GetString("VELVATIX_DB").TrimEnd
            _version = _row.GetString("VELVATIX_TB").TrimEnd

            _owner = ClassSchema(Of DDB).GetSubData("_owner", _lookup).TrimEnd
            _share = ClassSchema(Of DDB).GetSubData("_share", _lookup)
            _dag = ClassSchema(Of DDB).GetSubData("_dag", _lookup).TrimEnd()

            _ddbPage = _row.GetString("KEY_FIELDS").TrimEnd
            _updated.Text = _row.GetString("UPDATED").TrimEnd()

            ' PSM_DATA is only decompressed when non-empty. Decompress runs outside the Try, so
            ' its failure reaches the caller. An empty or unparseable string is caught below and
            ' leaves suspend, entities, description, group and settings at their empty defaults.
            Dim data As String = _row.GetString("PSM_DATA").TrimEnd
            If Not String.IsNullOrEmpty(data) Then data = Compressor.Decompress(data)
            Try
                Dim o_xml As XElement = XElement.Parse(data)
                ' The XML accessors yield Nothing for a missing attribute or element; _description
                ' and _settings take that result directly, so they can be Nothing when their
                ' elements are absent.
                _suspend = Nz(o_xml.@_suspend, String.Empty)
                _entities = Nz(o_xml.<_entities>.Value(), String.Empty)
                _description = o_xml.<_description>.Value
                _group = DNz(o_xml.<_group>.Value(), String.Empty)
                _settings = o_xml.<_settings>.Value()

            Catch ex As Exception

            End Try
        End Sub
        Private Sub New()
            'Empty constructor
        End Sub
#End Region

#Region "IGalleryItem Implementation"
        ''' <summary>
        ''' Caption and GroupId ignore writes, so the gallery always shows the page code and the
        ''' group read from PSM_DATA.
        ''' </summary>
        Public Property Caption As String Implements IGalleryItem.Caption
            Get
                Return _ddbPage
            End Get
            Set(ByVal value As String)
                'DDB is not renamable from the template explorer
            End Set
        End Property

        ''' <summary>
        ''' Prefixes the page, so page "12" gets the gallery id "ddb#12".
        ''' </summary>
        Public Function GetItemId() As String Implements IGalleryItem.GetItemId
            Return "ddb#" & _ddbPage
        End Function

        Public Property GroupId As String Implements IGalleryItem.GroupId
            Get
                Return _group
            End Get
            Set(ByVal value As String)
                'DDB is not moveable from the template explorer
            End Set
        End Property

        ''' <summary>
        ''' Private, so reachable only through IGalleryItem; unlike Caption and GroupId, its setter
        ''' does change the text that Description also returns.
        ''' </summary>
        Private Property GalleryDescription As String Implements IGalleryItem.Description
            Get
                Return _description
            End Get
            Set(value As String)
                _description = Nz(value, String.Empty)
            End Set
        End Property

#End Region

#Region "IStatus Interface"
        Public ReadOnly Property Status As Byte Implements IInfoStatus.Status
            Get
                ' Suspend is trimmed and uppercased first, so " s" maps to 2, "c" to 1, and empty
                ' or any other value to 0.
                Select Case _suspend.Trim.ToUpper()
                    Case "S"
                        Return 2
                    Case "C"
                        Return 1
                    Case Else
                        Return 0
                End Select
            End Get
        End Property
#End Region

    End Class
End Namespace
