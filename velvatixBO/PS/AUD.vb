' Pairs a Type with an audit flag for display, deriving identity, hash and names from the type's
' schema name. The public constructor stores "Y" when auditing is requested and an empty string
' otherwise, and the Audit setter normalizes later assignments. TypeName and GroupName turn the
' schema name's Leaf and Family into resource text.
Imports velvatix.Helper

Namespace PS
    Public Class AUD
        Inherits Csla.ReadOnlyBase(Of AUD)

#Region " Business Methods "
        'key
        Private _typeName As Type
        'attributes
        Private _audit As String = String.Empty

        Protected Overrides Function GetIdValue() As Object
            Return _typeName.ToClassSchemaName
        End Function

        ''' <summary>
        ''' Hashing the schema-name string makes two instances for the same type hash alike; Hash
        ''' exposes this value.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return GetIdValue.GetHashCode
        End Function

        Private Sub New()
            ExceptionThower.BusinessRuleStop(
                "no use empty constructor")
        End Sub

        Public Sub New(ByVal pCheckingClass As Type, ByVal pAuditing As Boolean)
            _typeName = pCheckingClass
            If Not pAuditing Then
                _audit = String.Empty
            Else
                _audit = "Y"
            End If
        End Sub

        Public ReadOnly Property TypeName() As String
            Get
                Return ResStr(TypeCode.Leaf)
            End Get
        End Property

        Public ReadOnly Property GroupName() As String
            Get
                Dim Family As String = TypeCode.Family
                Dim resKey As String = ResStr(Family)
                ' When ResStr hands back the family text unchanged, ignoring case, the group is
                ' reported as the "Not classified" resource instead.
                If Family.Equals(resKey, StringComparison.OrdinalIgnoreCase) Then
                    Return ResStr("Not classified")
                End If
                Return resKey
            End Get
        End Property

        Public ReadOnly Property TypeCode() As String
            Get
                Return _typeName.ToClassSchemaName
            End Get
        End Property

        Public ReadOnly Property CheckingClass() As Type
            Get
                Return _typeName
            End Get
        End Property

        Public ReadOnly Property Hash() As Integer
            Get
                Return GetHashCode()
            End Get
        End Property

        Public Property Audit() As String
            Get
                Return _audit
            End Get
            Set(ByVal value As String)
                ' Input is upper-cased and trimmed, e.g. " y " is stored as "Y".
                value = Nz(value, String.Empty).ToUpper.Trim
                If Not _audit.Equals(value) Then
                    _audit = value
                End If
            End Set
        End Property

#End Region
    End Class
End Namespace
