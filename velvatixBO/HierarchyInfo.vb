' Holds one read-only row of the hierarchy table: an id, a parent id, a code, a description, data
' and filter fields, ten HNc text fields, five decimal values and who last updated it. Instances
' are built by GetHierarchyInfo from a SafeDataReader while HierarchyInfoList fetches rows, or as
' a blank placeholder by EmptyHierarchyInfo. The id (_hId) serves as identity, sort key and
' document-link reference, while Code and LookUp expose _hCode. InvalidateCache and
' GetBOM_ByParent pass through to the shared cache and child queries on HierarchyInfoList.
Imports System
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.FilterOptions
Imports velvatix.Helper.SatResourceProxy
Imports velvatix.Helper.Bases
Imports velvatix.BO.SQLBuilder
<Serializable()> _
Partial Public Class HierarchyInfo
    Inherits ReadOnlyBase(Of HierarchyInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo
    Implements IDocLink

#Region " Business Properties and Methods "

    Public ReadOnly Property ParentId() As String
        Get
            Return _parentId
        End Get
    End Property


    ''' <summary>
    ''' Of the members here, only EmptyHierarchyInfo assigns any of these fields, and it sets just
    ''' _hId.
    ''' </summary>
    Private _hId As String
    Private _parentId As String
    Private _hCode As String
    Private _descriptn As String
    Private _dataType As String
    Private _dataId As String
    Private _filterRule As String
    Private _hType As String
    Private _hNc0 As String
    Private _hNc1 As String
    Private _hNc2 As String
    Private _hNc3 As String
    Private _hNc4 As String
    Private _hNc5 As String
    Private _hNc6 As String
    Private _hNc7 As String
    Private _hNc8 As String
    Private _hNc9 As String
    Private _value1 As Decimal
    Private _value2 As Decimal
    Private _value3 As Decimal
    Private _value4 As Decimal
    Private _value5 As Decimal
    Private _updated As velvatix.Helper.SmartDate
    Private _updatedBy As String


    #Region " Common Interface "

    ''' <summary>
    ''' IInfo.Code yields the id (_hId), while the public Code property below yields _hCode, so the
    ''' "code" a caller sees depends on whether it goes through the interface.
    ''' </summary>
    Private ReadOnly Property IInfo_Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _hId
        End Get
    End Property
    Public ReadOnly Property HCode() As String
        Get
            Return _hCode
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property
    Public ReadOnly Property DataType() As String
        Get
            Return _dataType
        End Get
    End Property
    Public ReadOnly Property DataId() As String
        Get
            Return _dataId
        End Get
    End Property
    Public ReadOnly Property FilterRule() As String
        Get
            Return _filterRule
        End Get
    End Property
    Public ReadOnly Property HType() As String
        Get
            Return _hType
        End Get
    End Property
    Public ReadOnly Property HNc0() As String
        Get
            Return _hNc0
        End Get
    End Property
    Public ReadOnly Property HNc1() As String
        Get
            Return _hNc1
        End Get
    End Property
    Public ReadOnly Property HNc2() As String
        Get
            Return _hNc2
        End Get
    End Property
    Public ReadOnly Property HNc3() As String
        Get
            Return _hNc3
        End Get
    End Property
    Public ReadOnly Property HNc4() As String
        Get
            Return _hNc4
        End Get
    End Property
    Public ReadOnly Property HNc5() As String
        Get
            Return _hNc5
        End Get
    End Property
    Public ReadOnly Property HNc6() As String
        Get
            Return _hNc6
        End Get
    End Property
    Public ReadOnly Property HNc7() As String
        Get
            Return _hNc7
        End Get
    End Property
    Public ReadOnly Property HNc8() As String
        Get
            Return _hNc8
        End Get
    End Property
    Public ReadOnly Property HNc9() As String
        Get
            Return _hNc9
        End Get
    End Property
    Public ReadOnly Property Value1() As Decimal
        Get
            Return _value1
        End Get
    End Property
    Public ReadOnly Property Formula() As Decimal
        Get
            Return _value1
        End Get
    End Property
    Public ReadOnly Property Value2() As Decimal
        Get
            Return _value2
        End Get
    End Property
    Public ReadOnly Property Value3() As Decimal
        Get
            Return _value3
        End Get
    End Property
    Public ReadOnly Property Value4() As Decimal
        Get
            Return _value4
        End Get
    End Property
    Public ReadOnly Property Value5() As Decimal
        Get
            Return _value5
        End Get
    End Property
    ''' <summary>
    ''' Formats the SmartDate as a four-digit year, two-digit month and two-digit day joined by
    ''' hyphens.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.ToString("yyyy-MM-dd")
        End Get
    End Property
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    #End Region


#End Region

#Region " IComparable Implementation "

    ''' <summary>
    '''   Override this method to compare this object with another object.
    ''' </summary>
    ''' <param name="IDObject">The object to compare to.</param>
    ''' <returns>
    ''' -1 if this object should appear before the compared object.
    '''  1 if this object should appear after the compared object.
    '''  0 if this object appears in the same location as the compared object.
    ''' </returns>
    ''' <remarks></remarks>
    '''   <exception cref="ArgumentException"><c>IDObject</c> not a type that this object can be compared with.</exception>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        'If the IDs match, return 0
        Dim mytarget As String = IDObject.ToString
        ' Ids are compared as trimmed strings, so " A1 " and "A1" rank equal; the other object is
        ' turned into text with ToString before comparing.
        Dim mytestValue As String = mytarget.Trim

        If _hId.Trim < mytestValue Then
            Return -1
        ElseIf _hId.Trim > mytestValue Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#Region " Infrastructure "
    ''' <summary>
    ''' Supplies _hId as the identity value the CSLA base class asks for.
    ''' </summary>
    Protected Overloads Overrides Function GetIdValue() As Object
        Return _hId
    End Function


    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _hCode
        End Get
    End Property

    Public ReadOnly Property Code As String
        Get
            Return Me._hCode
        End Get
    End Property


    ''' <summary>
    ''' Clears the shared cache of the whole list, not just this object, so the next lookup through
    ''' HierarchyInfoList reloads from the database.
    ''' </summary>
    Public Sub InvalidateCache()
        HierarchyInfoList.InvalidateCache()
    End Sub
    Friend Shared Function GetHierarchyInfo(ByVal dr As SafeDataReader) As HierarchyInfo
        Return New HierarchyInfo(dr)
    End Function
    ''' <summary>
    ''' Builds a placeholder holding only the id; every other string stays Nothing and every Decimal
    ''' stays zero, so a failed lookup still hands back an object instead of Nothing.
    ''' </summary>
    Friend Shared Function EmptyHierarchyInfo(Optional ByVal pHId As String = "") As HierarchyInfo
        Dim item As New HierarchyInfo
        With item
            ._hId = pHId
        End With
        Return item
    End Function


#End Region

#Region "IDocLink"
    Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' Joins the transaction type and the id with '#', e.g. type T and id 42 give "T#42".
        Return String.Format("{0}#{1}", Get_TransType, _hId)
    End Function

    Public Function Get_TransType() As String Implements IDocLink.Get_TransType
        ' The name is taken from the runtime type, so a derived class reports its own name.
        Return String.Format(Leaf(Me.GetType.ToString))
    End Function

    ''' <summary>
    ''' A hierarchy entry is reported as unlocked whatever its data.
    ''' </summary>
    Public Function Locked() As Boolean
        Return False
    End Function
#End Region

#Region "Customization"
    ''' <summary>
    ''' The Integer is converted to the String parameter, e.g. 7 becomes "7"; the rows whose parent
    ''' id matches are fetched fresh, not taken from the cached list.
    ''' </summary>
    Public Shared Function GetBOM_ByParent(ByVal HId As Integer) As HierarchyInfoList
        Return HierarchyInfoList.GetChildrenHierarchyInfoListByHID(HId)
    End Function
#End Region

End Class
