Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace SQLBuilder

    ''' <summary>
    ''' One column of a query: selected (with aggregate, alias, sub-string, order, expression) or a
    ''' filter (FilterFrom/FilterTo). Code is the path from the data source, "LA\CA\ACCNT_NAME":
    ''' source LA, link CA, column ACCNT_NAME. TreeCode is the same path dotted, relative to the
    ''' node the field hangs under in a tree (MyChild drops the first segment).
    ''' </summary>
    <Serializable()>
    Public Class Field

        Private _code As String = String.Empty
        Private _treeCode As String = String.Empty
        Private _alias As String = String.Empty
        Private _description As String = String.Empty
        Public Agregate As String = String.Empty
        Public FType As String = String.Empty
        Public Expression As String = String.Empty
        Public FilterFrom As String = String.Empty
        Public FilterTo As String = String.Empty
        Public SubFieldStart As Integer
        Public SubFieldLen As Integer
        ''' <summary>Position in ORDER BY; negative sorts descending, 0 not sorted.</summary>
        Public OrderBy As Integer
        ''' <summary>Number given when the field is added to a QDFields.</summary>
        Public FieldID As Integer
        Public _IsFixFilter As Boolean
        Public _forcedAND As Boolean
        Public _forcedOR As Boolean
        ''' <summary>The aggregate is negated (written "E=-n" in a formula).</summary>
        Public _reversedSum As Boolean

        Public Sub New(ByVal pAgregate As String, ByVal pCode As String, Optional ByVal pAlias As String = "", Optional ByVal pFType As String = "", Optional ByVal pReversedSum As Boolean = False)
            Agregate = If(pAgregate, String.Empty).Trim.ToUpper
            _code = NormalizeCode(pCode)
            _treeCode = _code.Replace("\", ".")
            _alias = If(pAlias, String.Empty).Trim
            FType = If(pFType, String.Empty).Trim
            _reversedSum = pReversedSum
            _description = MyCode
        End Sub

        ''' <summary>"/", "." and surrounding blanks are read as path separators; a leading one is dropped.</summary>
        Friend Shared Function NormalizeCode(ByVal pCode As String) As String
            Return Regex.Replace(If(pCode, String.Empty).Trim, "\s*[\\/.]\s*", "\").Trim("\"c)
        End Function

        Public ReadOnly Property Code As String
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property TreeCode As String
            Get
                Return _treeCode
            End Get
        End Property

        ''' <summary>The output name: the alias, else the last segment of the code.</summary>
        Public ReadOnly Property MyCode As String
            Get
                If _alias <> String.Empty Then Return _alias
                Return _code.Substring(_code.LastIndexOf("\"c) + 1)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property

        Public Sub DecorateDescriptn(ByVal pDescription As String)
            _description = If(String.IsNullOrEmpty(pDescription), MyCode, pDescription)
        End Sub

        ''' <summary>The path under a link: TreeCode has more than one segment.</summary>
        Public ReadOnly Property HasChild As Boolean
            Get
                Return _treeCode.Contains(".")
            End Get
        End Property

        Public Function MyChild() As Field
            Dim f As Field = CloneFilter()
            f._treeCode = _treeCode.Child
            Return f
        End Function

        ''' <summary>Source column path split: the link path (may be empty) and the column name.</summary>
        Friend ReadOnly Property PathPart As String
            Get
                Return If(_code.Contains("\"), _code.Substring(0, _code.LastIndexOf("\"c)), String.Empty)
            End Get
        End Property

        Friend ReadOnly Property ColumnPart As String
            Get
                Return _code.Substring(_code.LastIndexOf("\"c) + 1)
            End Get
        End Property

        ''' <summary>A parameter replaced into the SQL text (code "@NAME") instead of a column condition.</summary>
        Public ReadOnly Property isAdhoc As Boolean
            Get
                Return ColumnPart.StartsWith("@")
            End Get
        End Property

        ''' <summary>A value the user fills in (P1...P10), used by DecorateFilters and report variables.</summary>
        Public ReadOnly Property isUserDefinedParameter As Boolean
            Get
                Return ColumnPart.MatchesRegExp("^P[0-9]{1,2}$", True)
            End Get
        End Property

        ''' <summary>A value handed to a script (code "#NAME"), not to the query.</summary>
        Public ReadOnly Property isScriptParameters As Boolean
            Get
                Return ColumnPart.StartsWith("#")
            End Get
        End Property

        Public Function CloneFilter() As Field
            Return DirectCast(MemberwiseClone(), Field)
        End Function

        ''' <summary>FilterFrom as an SQL literal of the field's type.</summary>
        Public ReadOnly Property FilterFromDBValue As String
            Get
                Return QDFilter.Literal(FType, FilterFrom)
            End Get
        End Property

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim f = TryCast(obj, Field)
            If f Is Nothing Then Return False
            Return String.Equals(_code, f._code, StringComparison.OrdinalIgnoreCase) AndAlso Agregate = f.Agregate AndAlso
                String.Equals(MyCode, f.MyCode, StringComparison.OrdinalIgnoreCase) AndAlso Expression = f.Expression AndAlso
                FilterFrom = f.FilterFrom AndAlso FilterTo = f.FilterTo AndAlso SubFieldStart = f.SubFieldStart AndAlso SubFieldLen = f.SubFieldLen
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(_code)
        End Function

        Public Overrides Function ToString() As String
            Return _code
        End Function

    End Class

    <Serializable()>
    Public Class QDFields
        Inherits List(Of Field)

        ''' <summary>Adds the field with the next FieldID.</summary>
        Public Sub AddField(ByVal f As Field)
            f.FieldID = If(Count = 0, 1, Me.Max(Function(x) x.FieldID) + 1)
            Add(f)
        End Sub

        ''' <summary>The first field with this code (or output name when byCodeOnly is False); Nothing if none.</summary>
        Public Function getFieldByCode(ByVal pCode As String, Optional ByVal byCodeOnly As Boolean = True) As Field
            Dim c As String = Field.NormalizeCode(pCode)
            Return Me.FirstOrDefault(Function(f) String.Equals(f.Code, c, StringComparison.OrdinalIgnoreCase) OrElse
                                         (Not byCodeOnly AndAlso String.Equals(f.MyCode, c, StringComparison.OrdinalIgnoreCase)))
        End Function

    End Class

End Namespace
