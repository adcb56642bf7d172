Imports Csla
Imports velvatix.Helper

Namespace LA
''' <summary>Analysis dimension (SSRFMSC row with SUN_TB "AND"): category such as "T0" and
''' sub-category in KEY_FIELDS, the rest packed in SUN_DATA by the ND schema.</summary>
<Serializable()> _
Public Class NDInfo
    Inherits ReadOnlyBase(Of NDInfo)
    Implements IInfo

    Private _category As String = String.Empty
    Private _subCategory As String = String.Empty
    Private _lookup As String = String.Empty
    Private _description As String = String.Empty
    Private _nonValidated As String = String.Empty
    Private _amendable As String = String.Empty

    Public ReadOnly Property Category() As String
        Get
            Return _category
        End Get
    End Property
    Public ReadOnly Property SubCategory() As String
        Get
            Return _subCategory
        End Get
    End Property
    ''' <summary>
    ''' Code returns the category alone, so IInfo consumers see two dimensions that share a category
    ''' but differ in sub-category under the same code.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _category
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            ' The description is stored as read and converted from VNI to Unicode each time it is
            ' requested.
            Return StrUtilities.VNI2UniCode(_description)
        End Get
    End Property
    ''' <summary>"Y": any code is accepted for this dimension.</summary>
    Public ReadOnly Property NonValidated() As Boolean
        Get
            ' Only "Y" in either case gives True. An empty value, as on EmptyNDInfo, gives False.
            Return _nonValidated.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    ''' <summary>"Y": posted codes of this dimension may be amended.</summary>
    Public ReadOnly Property Amendable() As Boolean
        Get
            Return _amendable.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _category & ":" & _subCategory
    End Function

    ''' <summary>
    ''' Only the category is set. The identity of an empty info for "T0" is "T0:", and both flags
    ''' read False.
    ''' </summary>
    Public Shared Function EmptyNDInfo(ByVal Category As String) As NDInfo
        Return New NDInfo With {._category = If(Category, String.Empty)}
    End Function

    ''' <summary>
    ''' The layout comes from ND's schema, so ND and NDInfo read KEY_FIELDS and SUN_DATA with the
    ''' same positions. Unlike ND's fetch, this parses category and sub-category from the row
    ''' itself.
    ''' </summary>
    Friend Shared Function GetNDInfo(ByVal row As SSRFMSC) As NDInfo
        Dim info As New NDInfo
        Dim keys As String = If(row.KEY_FIELDS, String.Empty)
        Dim data As String = If(row.SUN_DATA, String.Empty)
        info._category = ClassSchema(Of ND).GetSubData("_category", keys).Trim
        ' The sub-category is only trimmed at the end, so leading spaces are kept, while the
        ' category is fully trimmed.
        info._subCategory = ClassSchema(Of ND).GetSubData("_subCategory", keys).TrimEnd
        info._lookup = If(row.LOOKUP, String.Empty).Trim
        info._description = ClassSchema(Of ND).GetSubData("_description", data).Trim
        info._nonValidated = ClassSchema(Of ND).GetSubData("_nonValidated", data).Trim
        info._amendable = ClassSchema(Of ND).GetSubData("_amendable", data).Trim
        Return info
    End Function

    Private Sub New()
    End Sub
End Class
End Namespace
