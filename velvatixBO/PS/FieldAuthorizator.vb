' Describes whether one field of a class may be read or written. The class's schema name plus the
' field name form the identity, which FieldId and the hash both use, so two instances for the same
' class and field count as the same entry. The CanRead and CanWrite codes are stored trimmed and
' upper-cased. A field built as not writable keeps the code "R" whatever is assigned later.
Imports velvatix.Helper

Namespace PS

Public Class FieldAuthorizator
	Inherits Csla.ReadOnlyBase(Of FieldAuthorizator)

#Region "Header, Security & Accessors"

	Private _typeName As System.Type
	Private _fieldName As String = String.Empty
	Private _canRead As String = String.Empty
	Private _canWrite As String = String.Empty

	Protected Overrides Function GetIdValue() As Object
		' The identity has the form "<schema name>.<field name>". GetHashCode and FieldId both
		' reuse it, so changing this format changes both.
		Return String.Format("{0}.{1}", _typeName.ToClassSchemaName(), _fieldName)
	End Function

	Public Function FieldId() As String
		Return GetIdValue().ToString()
	End Function

	Public Overrides Function GetHashCode() As Integer
		Return GetIdValue.GetHashCode()
	End Function

	Private Sub New()
		' Calls BusinessRuleStop with a message against using the empty constructor, so instances
		' are meant to come from the three-argument constructor.
		ExceptionThower.BusinessRuleStop("no use empty constructor")
	End Sub

	Public Sub New(ByVal pCheckingClass As System.Type, ByVal pFieldName As String, ByVal pCanWrite As Boolean)
		_typeName = pCheckingClass
		_fieldName = pFieldName
		' A writable field leaves _canWrite empty. "R" here makes the CanWrite setter ignore every
		' later assignment.
		If Not pCanWrite Then _canWrite = "R"
	End Sub
#End Region

	Public ReadOnly Property TypeName As String
		Get
			Return SatResourceProxy.ResStr(TypeCode.Leaf)
		End Get
	End Property

	Public ReadOnly Property TypeCode As String
		Get
			Return _typeName.ToClassSchemaName()
		End Get
	End Property

	Public ReadOnly Property CheckingClass As System.Type
		Get
			Return _typeName
		End Get
	End Property

	Public ReadOnly Property FieldName As String
		Get
			Return _fieldName
		End Get
	End Property

	Friend ReadOnly Property FieldDescription As String
		Get
			Return SatResourceProxy.ResStr(_fieldName)
		End Get
	End Property

	Public ReadOnly Property Hash As Integer
		Get
			Return GetHashCode()
		End Get
	End Property

	Public Property CanRead() As String
		Get
			Return _canRead
		End Get
		Set(ByVal Value As String)
			' Nothing becomes empty, then the value is upper-cased and trimmed, so " r " is stored
			' as "R".
			Value = Nz(Value, String.Empty).ToUpper.Trim
            If Not _canRead.Equals(Value) Then _canRead = Value
		End Set
	End Property

    Public Property CanWrite() As String
        Get
            Return _canWrite
        End Get
        Set(ByVal Value As String)
            If _canWrite = "R" Then Exit Property
            Value = Nz(Value, String.Empty).ToUpper.Trim
            If Not _canWrite.Equals(Value) Then _canWrite = Value
        End Set
    End Property

End Class

End Namespace
