Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace LA
''' <summary>One analysis dimension as a business object (SSRFMSC, SUN_TB "AND"), as exported by
''' NDInfoList.TransferOut.</summary>
<Serializable()> _
Public Class ND
    Inherits BusinessBase(Of ND)

    ''' <summary>
    ''' This is the SUN_TB value that selects analysis-dimension rows in SSRFMSC.
    ''' </summary>
    Friend Const _SUNTB As String = "AND"
    ''' <summary>
    ''' These fields are set only when DataPortal_Fetch finds a matching row; otherwise every
    ''' property stays an empty string.
    ''' </summary>
    Private _category As String = String.Empty
    Private _subCategory As String = String.Empty
    Private _lookUp As String = String.Empty
    Private _description As String = String.Empty
    Private _shortDesc As String = String.Empty
    Private _mask As String = String.Empty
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
    Public ReadOnly Property LookUp() As String
        Get
            Return _lookUp
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property
    Public ReadOnly Property ShortDesc() As String
        Get
            Return _shortDesc
        End Get
    End Property
    Public ReadOnly Property Mask() As String
        Get
            Return _mask
        End Get
    End Property
    Public ReadOnly Property NonValidated() As String
        Get
            Return _nonValidated
        End Get
    End Property
    Public ReadOnly Property Amendable() As String
        Get
            Return _amendable
        End Get
    End Property

    ''' <summary>
    ''' The identity is category and sub-category joined by a colon: "T0" and "A" give "T0:A".
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _category & ":" & _subCategory
    End Function

    ''' <summary>
    ''' Null arguments become empty strings, which DataPortal_Fetch needs because it calls PadRight
    ''' on the category.
    ''' </summary>
    Public Shared Function GetND(ByVal Category As String, ByVal SubCategory As String) As ND
        Return DataPortal.Fetch(Of ND)(New Criteria With {.Category = If(Category, String.Empty), .SubCategory = If(SubCategory, String.Empty)})
    End Function

    Private Sub New()
    End Sub

    <Serializable()> _
    Private Class Criteria
        Public Category As String
        Public SubCategory As String
    End Class

    ''' <summary>The row whose KEY_FIELDS start with the category and sub-category.</summary>
    Private Sub DataPortal_Fetch(ByVal crit As Criteria)
        ' The category is padded to the schema width of _category and then the sub-category is
        ' appended. If that width were 5, "T0" and "A" would give "T0   A". PadRight never
        ' shortens a string, so a category longer than the width is kept whole.
        Dim key As String = crit.Category.PadRight(ClassSchema(Of ND).FieldLen("_category")) & crit.SubCategory
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim dtb As String = velvatixContext.CurrentBECode
            ' The query filters only on entity and table. The key is then compared row by row in
            ' memory.
            For Each row As SSRFMSC In From r In ctx.DataContext.SSRFMSCs Where r.SUN_DB = dtb AndAlso r.SUN_TB = _SUNTB
                ' Trailing spaces are trimmed on both sides, so a padded KEY_FIELDS still matches.
                ' With an empty sub-category, "T0   " and "T0" are treated as equal.
                If Not If(row.KEY_FIELDS, String.Empty).TrimEnd.Equals(key.TrimEnd) Then Continue For
                Dim data As String = If(row.SUN_DATA, String.Empty)
                ' Category and sub-category are copied from the criteria, not parsed back from
                ' KEY_FIELDS.
                _category = crit.Category
                _subCategory = crit.SubCategory
                _lookUp = If(row.LOOKUP, String.Empty).Trim
                ' The remaining values are cut out of SUN_DATA at the positions the ND schema
                ' gives each field name.
                _description = ClassSchema(Of ND).GetSubData("_description", data).Trim
                _shortDesc = ClassSchema(Of ND).GetSubData("_shortDesc", data).Trim
                _mask = ClassSchema(Of ND).GetSubData("_mask", data).Trim
                _nonValidated = ClassSchema(Of ND).GetSubData("_nonValidated", data).Trim
                _amendable = ClassSchema(Of ND).GetSubData("_amendable", data).Trim
                ' Only the first matching row is used.
                Exit For
            Next
        End Using
    End Sub
End Class
End Namespace
