Namespace PS
    ''' <summary>
    ''' Read-only CSLA object for one QD source. Lookup and Descriptn are set by Friend code in the
    ''' assembly.
    ''' </summary>
    Public Class QDAuthorizator
        Inherits Csla.ReadOnlyBase(Of QDAuthorizator)
        'This class hodes properties of the key BO of a QD
        'Not efficient (dB wise) but it's the way considering the design of BO Framework.
        'the purpose of this class is to serve a list of QDs to provide the mapping:
        '      with their acces authorization, and with its applicable ClassName
        'expectation is to have no more 100 entries

        'a oneway solution is to filter the 5kLIST of Lookups, to keep only the associated with QDs then to clean the doubles.
        '. Since lookups are few (<20) this solution seems unapplicable (to slow for the User Impatience (5 sec))

        'Class Field qdSource
        Private _qdSource As String

        ''' <summary>
        ''' The parameterless constructor always stops through BusinessRuleStop, so callers must
        ''' supply a source.
        ''' </summary>
        Private Sub New()
            Helper.ExceptionThower.BusinessRuleStop("no use empty constructor")
        End Sub

        Public Sub New(ByVal pQDSource As String)
            MyBase.New()
            _qdSource = pQDSource
        End Sub
        ''' <summary>
        ''' CSLA uses the source string as this object's identity.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _qdSource
        End Function
        Public ReadOnly Property QDSource() As String
            Get
                Return _qdSource
            End Get
        End Property
        ' LOOKUP would be the LookupCategory and not the Lookup name
        ' LIST would be the Table name
        ' need to get "DESCNAME" - which is found in the "Field properties" table.....

        Friend _lookup As String
        Public ReadOnly Property Lookup() As String
            Get
                Return _lookup
            End Get
        End Property


        Friend _descriptn As String = String.Empty
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property

        Private _className As String = String.Empty
        Public Property ClassName() As String
            Get
                Return _className
            End Get
            Set(ByVal value As String)
                ' Passed through Nz, then upper-cased and trimmed, so stored names ignore case and
                ' outer spaces.
                value = Helper.StrUtilities.Nz(value, String.Empty).ToUpper.Trim
                If Not _className.Equals(value) Then
                    _className = value
                End If
            End Set
        End Property
    End Class

End Namespace
