' Holds one read-only DBL entry built from a velvatix_RFMSC row. KEY_FIELDS gives the id, and
' PSM_DATA holds an XML document of the entry's settings, decompressed first when not empty.
' Entries form a tree through the parent id. The tree members search the list from
' DBLInfoList.GetDBLInfoList, so they only see entries the current user may access. GetDDBInfo
' resolves the dashboard an entry opens, and GetMyURLParameter turns its code and parameters into
' a query string. Instances come only from the two shared factories, because both constructors are
' private.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Linq
Imports Csla
Imports System.Xml.Linq
Imports System.Collections.Generic

Namespace Gadget
    ''' <summary>
    ''' Read-only DBL entry.
    ''' </summary>
    <Serializable()> _
    Public Class DBLInfo
        Inherits ReadOnlyBase(Of DBLInfo)
        Implements IComparable, IInfo, ITreeNode(Of DBLInfo)
#Region " Business Properties and Methods "

        ''' <summary>
        ''' Every field starts as an empty string, so when an element is missing or the XML fails to
        ''' parse, the getters return empty text rather than Nothing.
        ''' </summary>
        Private _dblId As String = String.Empty
        Private _entity As String = String.Empty
        Private _ddbCode As String = String.Empty
        Private _p1 As String = String.Empty
        Private _p2 As String = String.Empty
        Private _p3 As String = String.Empty
        Private _p4 As String = String.Empty
        Private _p5 As String = String.Empty
        Private _p6 As String = String.Empty
        Private _p7 As String = String.Empty
        Private _p8 As String = String.Empty
        Private _p9 As String = String.Empty
        Private _p10 As String = String.Empty
        Private _l1 As String = String.Empty
        Private _parentDbl As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _imgId As String = String.Empty
        Private _linkText As String = String.Empty
        Private _updatedBy As String = String.Empty
        Private _updated As New velvatix.Helper.SmartDate
        Private _close As String = String.Empty
        Private _hide As String = String.Empty
        Private _color As String = String.Empty

        ''' <summary>
        ''' Gets the Reference ID.
        ''' </summary>
        ''' <value>The Reference ID.</value>
        Public ReadOnly Property DblId() As String
            Get
                Return _dblId
            End Get
        End Property
        Public ReadOnly Property Entity() As String
            Get
                Return _entity
            End Get
        End Property
        Public ReadOnly Property DdbCode() As String
            Get
                Return _ddbCode
            End Get
        End Property
        Public ReadOnly Property P1() As String
            Get
                Return _p1
            End Get
        End Property
        Public ReadOnly Property P2() As String
            Get
                Return _p2
            End Get
        End Property
        Public ReadOnly Property P3() As String
            Get
                Return _p3
            End Get
        End Property
        Public ReadOnly Property P4() As String
            Get
                Return _p4
            End Get
        End Property
        Public ReadOnly Property P5() As String
            Get
                Return _p5
            End Get
        End Property
        Public ReadOnly Property P6() As String
            Get
                Return _p6
            End Get
        End Property
        Public ReadOnly Property P7() As String
            Get
                Return _p7
            End Get
        End Property
        Public ReadOnly Property P8() As String
            Get
                Return _p8
            End Get
        End Property
        Public ReadOnly Property P9() As String
            Get
                Return _p9
            End Get
        End Property

        Public ReadOnly Property P10() As String
            Get
                Return _p10
            End Get
        End Property
        Public ReadOnly Property L1() As String
            Get
                Return _l1
            End Get
        End Property
        Public ReadOnly Property ParentDbl() As String
            Get
                Return _parentDbl
            End Get
        End Property
        ''' <summary>
        ''' Returns the same id as DblId and Code.
        ''' </summary>
        Public ReadOnly Property Dbl() As String
            Get
                Return _dblId
            End Get
        End Property
        Public ReadOnly Property Description() As String Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property
        Public ReadOnly Property ImgId() As String
            Get
                Return _imgId
            End Get
        End Property
        Public ReadOnly Property LinkText() As String
            Get
                Return _linkText
            End Get
        End Property
        Public ReadOnly Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
        End Property
        Public ReadOnly Property Updated() As String
            Get
                Return _updated.Text
            End Get
        End Property
        ''' <summary>
        ''' True only for "Y" in either case. Empty or any other text gives False, which is also
        ''' what entries from EmptyDBLInfo report.
        ''' </summary>
        Public ReadOnly Property Close() As Boolean
            Get
                Return _close.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property Hide() As Boolean
            Get
                Return _hide.Equals("Y", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Public ReadOnly Property Color() As String
            Get
                Return _color
            End Get
        End Property
        ''' <summary>
        ''' Returns the Reference ID value.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            ' The value handed to the base class as this entry's identity. It is the trimmed
            ' KEY_FIELDS for fetched rows, or the id exactly as passed to EmptyDBLInfo.
            Return _dblId
        End Function
        ''' <summary>
        ''' Both sides are trimmed and compared as strings, not numbers, so an id "A10" sorts before
        ''' "A9" because '1' precedes '9'. IDObject must not be Nothing, since its ToString is
        ''' called first.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
            Dim i As String = IDObject.ToString
            Dim s As String = i.Trim
            If _dblId.Trim < s Then
                Return -1
            ElseIf _dblId.Trim > s Then
                Return 1
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' DBLInfoList keys its lookup dictionary and its range export on this value.
        ''' </summary>
        ReadOnly Property Code() As String Implements IInfo.Code
            Get
                Return _dblId
            End Get
        End Property
        ''' <summary>
        ''' Exposes the parent id, which is how an entry points to the one above it in the tree.
        ''' </summary>
        Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
            Get
                Return _parentDbl
            End Get
        End Property
        ''' <summary>
        ''' Clears the shared cache of DBLInfoList, so it affects every entry and caller, not only
        ''' this one. The next lookup refetches from the database.
        ''' </summary>
        Public Sub InvalidateCache()
            DBLInfoList.InvalidateCache()
        End Sub
        Public Function GetDDBInfo() As DDBInfo
            ' The dashboard the link opens: page DdbCode of the stored entity, else of the current
            ' business entity; an empty info when there is none.
            Dim info As DDBInfo = Nothing
            DDBInfoList.ContainsCode(Nz(_entity, velvatixContext.CurrentBECode), _ddbCode, info)
            Return info
        End Function
#End Region
        ''' <summary>
        ''' The ID pair is always added, even when DdbCode is empty. Each parameter from P1 to P10,
        ''' and then L1, is added only when it has text. Values go into the string as stored.
        ''' </summary>
        Public Function GetMyURLParameter() As String
            Dim tmp As New Dictionary(Of String, String)
            'now get the right url
            tmp.Add("ID", Me.DdbCode)
            If Not String.IsNullOrEmpty(Me.P1) Then tmp.Add("P1", Me.P1)
            If Not String.IsNullOrEmpty(Me.P2) Then tmp.Add("P2", Me.P2)
            If Not String.IsNullOrEmpty(Me.P3) Then tmp.Add("P3", Me.P3)
            If Not String.IsNullOrEmpty(Me.P4) Then tmp.Add("P4", Me.P4)
            If Not String.IsNullOrEmpty(Me.P5) Then tmp.Add("P5", Me.P5)
            If Not String.IsNullOrEmpty(Me.P6) Then tmp.Add("P6", Me.P6)
            If Not String.IsNullOrEmpty(Me.P7) Then tmp.Add("P7", Me.P7)
            If Not String.IsNullOrEmpty(Me.P8) Then tmp.Add("P8", Me.P8)
            If Not String.IsNullOrEmpty(Me.P9) Then tmp.Add("P9", Me.P9)
            If Not String.IsNullOrEmpty(Me.P10) Then tmp.Add("P10", Me.P10)
            If Not String.IsNullOrEmpty(Me.L1) Then tmp.Add("L1", Me.L1)

            ' With DdbCode "D1", P1 "x" and P3 "y", the pairs are "ID=D1", "P1=x" and "P3=y",
            ' which are joined into "ID=D1&P1=x&P3=y".
            Dim arr As String() = (From itm In tmp Select String.Format("{0}={1}", itm.Key, itm.Value)).ToArray
            Dim s As String = String.Join("&", arr)
            Return s
        End Function
        Friend Shared Function GetDBLInfo(ByVal dr As velvatix_RFMSC) As DBLInfo
            Return New DBLInfo(dr)

        End Function
        ''' <summary>
        ''' Builds an entry whose only set field is the id. Every other property is empty or False,
        ''' and IsRoot is True. Lookups in DBLInfoList return this entry when the id is not found,
        ''' so callers never receive Nothing.
        ''' </summary>
        Friend Shared Function EmptyDBLInfo(Optional ByVal pDblId As String = "") As DBLInfo
            Dim tmp As New DBLInfo
            With tmp
                ._dblId = pDblId
            End With
            Return tmp
        End Function
        Private Sub New(ByVal _DBL As velvatix_RFMSC)
            ' PSM_DATA is trimmed before the emptiness check, so whitespace-only data skips
            ' decompression and then fails to parse below.
            Dim psm_data As String = _DBL.PSM_DATA.Trim
            If Not String.IsNullOrEmpty(psm_data) Then
                psm_data = Compressor.Decompress(psm_data)
            End If
            ' The id is set before the Try, so it survives a failed parse.
            _dblId = _DBL.KEY_FIELDS.Trim
            ' Any parse error, including the one from empty text, is caught and ignored. Fields
            ' assigned before the failing line keep their values, and the rest stay empty.
            Try
                ' Each element name matches the field it fills. The .Value axis property gives
                ' Nothing when an element is absent.
                Dim _xml As XElement = XElement.Parse(psm_data)
                _ddbCode = DNz(_xml.<_ddbCode>.Value, String.Empty)
                _entity = DNz(_xml.<_entity>.Value, String.Empty)
                _p1 = DNz(_xml.<_p1>.Value, String.Empty)
                _p2 = DNz(_xml.<_p2>.Value, String.Empty)
                _p3 = DNz(_xml.<_p3>.Value, String.Empty)
                _p4 = DNz(_xml.<_p4>.Value, String.Empty)
                _p5 = DNz(_xml.<_p5>.Value, String.Empty)
                _p6 = DNz(_xml.<_p6>.Value, String.Empty)
                _p7 = DNz(_xml.<_p7>.Value, String.Empty)
                _p8 = DNz(_xml.<_p8>.Value, String.Empty)
                _p9 = DNz(_xml.<_p9>.Value, String.Empty)
                _p10 = DNz(_xml.<_p10>.Value, String.Empty)
                _l1 = DNz(_xml.<_l1>.Value, String.Empty)
                _parentDbl = DNz(_xml.<_parentDbl>.Value, String.Empty)
                _descriptn = DNz(_xml.<_descriptn>.Value, String.Empty)
                _imgId = DNz(_xml.<_imgId>.Value, String.Empty)
                _linkText = DNz(_xml.<_linkText>.Value, String.Empty)
                _hide = DNz(_xml.<_hide>.Value, String.Empty)
                _color = DNz(_xml.<_color>.Value, String.Empty)
                _updatedBy = DNz(_xml.<_updatedBy>.Value, String.Empty)
                _close = DNz(_xml.<_close>.Value, String.Empty)
            Catch ex As Exception

            End Try
            ' The update stamp is read outside the Try, so it is kept even when the XML cannot be
            ' read.
            _updated.Text = _DBL.UPDATED.Trim
        End Sub
        ''' <summary>
        ''' Used only by EmptyDBLInfo, so every instance comes from a row or from that factory.
        ''' </summary>
        Private Sub New()
            'no direct creation
        End Sub

#Region "Tree Node Implementation"
        ''' <summary>
        ''' Computed on first read and then kept for the life of this object, even after
        ''' InvalidateCache.
        ''' </summary>
        Private _hasChildren As Nullable(Of Boolean)
        ReadOnly Property HasChildren() As Boolean Implements ITreeNode(Of DBLInfo).HasChildren
            Get
                If Not _hasChildren.HasValue Then
                    ' Counts only children that are visible to the current user and not hidden.
                    ' The id is compared untrimmed here, while MyChildren trims it.
                    Dim found = From _eq In DBLInfoList.GetDBLInfoList Where _eq._parentDbl.Equals(DblId) AndAlso _eq.Hide = False
                    _hasChildren = found.Count > 0
                End If
                Return _hasChildren
            End Get
        End Property
        ReadOnly Property IsRoot() As Boolean Implements ITreeNode(Of DBLInfo).IsRoot
            Get
                ' An entry with no parent id is a tree root, and so is every entry from
                ' EmptyDBLInfo.
                Return String.IsNullOrEmpty(_parentDbl)
            End Get
        End Property
        Public Function MyChildren() As List(Of DBLInfo) Implements ITreeNode(Of DBLInfo).MyChildren
            ' Rebuilt on every call from a freshly filtered list, with hidden entries left out.
            Dim myDetail =
                From _eq In DBLInfoList.GetDBLInfoList
                Where _eq._parentDbl.Equals(DblId.Trim) AndAlso _eq.Hide = False
            Return myDetail.ToList
        End Function
        ReadOnly Property Text() As String Implements ITreeNode(Of DBLInfo).Text
            Get
                Return Nz(_descriptn, LinkText)
            End Get
        End Property
        ReadOnly Property ToolTips() As String Implements ITreeNode(Of DBLInfo).ToolTips
            Get
                Return _linkText
            End Get
        End Property
        ''' <summary>
        ''' Returns this entry followed by each child, with each child's own descendants directly
        ''' after it. Hidden entries are included here. The parent links must form a tree, because a
        ''' cycle would recurse without end. Each level asks DBLInfoList for a new filtered list.
        ''' </summary>
        Friend Function GetMyDecendants() As List(Of DBLInfo)
            Dim lst As New List(Of DBLInfo)
            lst.Add(Me)
            For Each d As DBLInfo In DBLInfoList.GetDBLInfoList
                If d.ParentDbl = Me.DblId Then
                    For Each c As DBLInfo In d.GetMyDecendants
                        lst.Add(c)
                    Next
                End If
            Next
            Return lst
        End Function
#End Region
    End Class
End Namespace
