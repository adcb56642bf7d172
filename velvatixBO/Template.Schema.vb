' Reads a fixed-width record layout for a class from an XML schema, then cuts fields out of one
' flat data string or writes fields into it. ClassField turns one field element into its id,
' 1-based start, length, type and flags. ClassSchema(Of T) loads the list once per closed type T,
' keyed by T's schema name, and each accessor looks a field up by id before using its position. A
' failed load leaves an empty list, so each later field lookup throws.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports velvatix.Helper

Namespace BusinessRules
<Serializable()> _
Friend Class ClassField
    Private Const XML_fID As String = "id"
    Private Const XML_isPK As String = "isPK"
    Private Const XML_Type As String = "type"
    Private Const XML_Start As String = "start"
    Private Const XML_Len As String = "len"
    Private Const XML_Required As String = "required"
    Private Const XML_Regex As String = "regex"
    Private Const XML_row As String = "field"

    Private _fID As String = String.Empty
    Private _isPK As String = String.Empty
    Private _start As Integer
    Private _len As Integer
    Private _ftype As String = String.Empty
    Private _required As String = String.Empty
    Private _regexPattern As String = String.Empty

    Public ReadOnly Property FieldID() As String
        Get
            Return _fID
        End Get
    End Property

    Public ReadOnly Property isPK() As Boolean
        Get
            ' Only "Y", in either case, marks a key field. An empty or any other value means
            ' false.
            Return Nz(_isPK, String.Empty).ToUpper = "Y"
        End Get
    End Property

    Public ReadOnly Property FieldName() As String
        Get
            Dim retVal As String = _fID
            ' Each underscore followed by a letter or digit has that character upper-cased, then
            ' all underscores are dropped. For example cust_no becomes custNo and CUST_NO becomes
            ' CUSTNO.
            For Each regexMatch As Match In Regex.Matches(retVal, "_[A-Z,a-z,0-9]")
                retVal = retVal.Replace(regexMatch.Value, regexMatch.Value.ToUpper)
            Next
            Return retVal.Replace("_", String.Empty)
        End Get
    End Property

    Public ReadOnly Property Start() As Integer
        Get
            Return _start
        End Get
    End Property

    Public ReadOnly Property Len() As Integer
        Get
            Return _len
        End Get
    End Property

    Public ReadOnly Property FType() As String
        Get
            ' Matching is case-sensitive, so a type such as "CHAR" falls to Case Else and comes
            ' back unchanged. For example varchar with len 20 gives varchar(20).
            Select Case _ftype
                Case "char"
                    Return String.Format("char({0})", _len)
                Case "nchar"
                    Return String.Format("nchar({0})", _len)
                Case "varchar"
                    Return String.Format("varchar({0})", _len)
                Case "nvarchar"
                    Return String.Format("nvarchar({0})", _len)
                Case "Decimal", "dec"
                    Return String.Format("numeric({0})", _len)
                Case "Integer", "int"
                    Return "int"
                ' SmartDate and SmartPeriod values are kept as integers, so they map to int like
                ' plain integers.
                Case "SD", "SmartDate"
                    Return "int"
                Case "SP", "SmartPeriod"
                    Return "int"
                Case Else
                    Return _ftype
            End Select
        End Get
    End Property

    Public ReadOnly Property Required() As Boolean
        Get
            Return Nz(_required, String.Empty).ToUpper = "Y"
        End Get
    End Property

    Public ReadOnly Property RegexPattern() As String
        Get
            Return _regexPattern
        End Get
    End Property

    Public Sub New(ByVal xmlData As XElement)
        Dim xnID As XName, xnType As XName, _
                xnIsPK As XName, _
                xnStart As XName, xnLen As XName, _
                xnRequired As XName, xnRegex As XName
        Dim ns As XNamespace = XNamespace.Get("")

        xnID = ns.GetName(XML_fID)
        xnType = ns.GetName(XML_Type)
        xnIsPK = ns.GetName(XML_isPK)
        xnStart = ns.GetName(XML_Start)
        xnLen = ns.GetName(XML_Len)
        xnRequired = ns.GetName(XML_Required)
        xnRegex = ns.GetName(XML_Regex)

        ' A missing attribute becomes an empty string, or 0 for start and len. Text values are
        ' trimmed, so " y " still counts as Y for isPK and Required.
        _fID = DNz(My.InternalXmlHelper.AttributeValue(xmlData, xnID), String.Empty).Trim
        _ftype = DNz(My.InternalXmlHelper.AttributeValue(xmlData, xnType), String.Empty).Trim
        _isPK = DNz(My.InternalXmlHelper.AttributeValue(xmlData, xnIsPK), String.Empty).Trim
        _start = DNz(My.InternalXmlHelper.AttributeValue(xmlData, xnStart), 0)
        _len = DNz(My.InternalXmlHelper.AttributeValue(xmlData, xnLen), 0)
        _required = DNz(My.InternalXmlHelper.AttributeValue(xmlData, xnRequired), String.Empty).Trim
        _regexPattern = DNz(My.InternalXmlHelper.AttributeValue(xmlData, xnRegex), String.Empty).Trim
    End Sub
End Class

<Serializable()> _
Friend Class ClassSchema(Of T)

    ''' <summary>
    ''' Loaded once per closed generic type by the shared constructor. Every lookup in this class
    ''' scans it.
    ''' </summary>
    Public Shared _fieldList As ReadOnlyCollection(Of ClassField)

    Private Shared _resourceCode As String = String.Empty

    ''' <summary>
    ''' Runs once for each T. On any failure the error is logged and the list stays empty instead of
    ''' the type failing to initialize.
    ''' </summary>
    Shared Sub New()
        Try
            ' The schema name of T selects which schema Fetch loads.
            _resourceCode = GetType(T).ToClassSchemaName
            _fieldList = ClassSchema(Of T).Fetch
        Catch ex As Exception
            TextLogger.Log(ex)
            _fieldList = New ReadOnlyCollection(Of ClassField)(New List(Of ClassField))
        End Try
    End Sub

    Public Shared Function FieldStart(ByVal FieldId As String) As Integer
        Dim schemaField As ClassField = Nothing
        ' An unknown id throws with the schema name and field id, so callers get a clear error
        ' rather than a zero position.
        If Not ClassSchema(Of T).ContainsField(FieldId, schemaField) Then Throw New Exception(String.Format("Schema {0}" & _
                " does not contain required field {1}", _resourceCode, FieldId))
        Return schemaField.Start
    End Function

    Public Shared Function FieldLen(ByVal Field As String) As Integer
        Dim schemaField As ClassField = Nothing
        If Not ClassSchema(Of T).ContainsField(Field, schemaField) Then Throw New Exception(String.Format("Schema {0}" & _
                " does not contain required field {1}", _resourceCode, Field))
        Return schemaField.Len
    End Function

    Public Shared Function FieldType(ByVal Field As String) As String
        Dim schemaField As ClassField = Nothing
        If Not ClassSchema(Of T).ContainsField(Field, schemaField) Then Throw New Exception(String.Format("Schema {0}" & _
                " does not contain required field {1}", _resourceCode, Field))
        Return schemaField.FType
    End Function

    Public Shared Function GetSubData(ByVal fieldId As String, ByVal _data As String) As String
        Dim start As Integer = ClassSchema(Of T).FieldStart(fieldId)
        Dim len As Integer = ClassSchema(Of T).FieldLen(fieldId)
        ' Start is 1-based. With data "ABCDEFG", start 3 and len 4, Substring(2, Min(4, 5)) gives
        ' "CDEF". With data "ABCDE" the length is cut to 3, giving "CDE". Data shorter than start
        ' gives an empty string.
        If _data.Length < start Then Return String.Empty
        Return _data.Substring(start - 1, Math.Min(len, _data.Length - start + 1))
    End Function

    ''' <summary>
    ''' _data is ByRef because the filled string replaces the caller's. DBNull (an empty date's DBValue) fills blanks.
    ''' </summary>
    Public Shared Sub SetSubData(ByVal fieldId As String, ByVal subdata As Object, ByRef _data As String)
        Dim start As Integer = ClassSchema(Of T).FieldStart(fieldId)
        Dim len As Integer = ClassSchema(Of T).FieldLen(fieldId)
        ' Start and length are looked up again inside the call, so an unknown field throws before
        ' _data changes. Fill pads with spaces.
        _data.Fill(ClassSchema(Of T).FieldStart(fieldId), ClassSchema(Of T).FieldLen(fieldId), DNz(subdata), " "c)
    End Sub

    Private Shared Function ContainsField(ByVal id As String, _
     Optional ByRef RetField As ClassField = Nothing) As Boolean
        For Each schemaField As ClassField In ClassSchema(Of T)._fieldList
            ' Comparison ignores case and surrounding spaces. With duplicate ids the first field
            ' in schema order wins.
            If schemaField.FieldID.ToUpper.Trim = id.ToUpper.Trim Then
                RetField = schemaField
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function Fetch() As ReadOnlyCollection(Of ClassField)
        Dim fields As IEnumerable(Of ClassField)
        Dim fieldList As New List(Of ClassField)
        Dim currentClassSchema As XElement
        Dim xnSchema As XName
        Dim ns As XNamespace = XNamespace.Get("")
        xnSchema = ns.GetName("field")
        currentClassSchema = SchemaProvider.GetSchemaByCode(_resourceCode)
        ' Takes every "field" element at any depth, in document order, and turns each into a
        ' ClassField.
        fields = From field In currentClassSchema.Descendants(xnSchema) _
                 Select New ClassField(field)
        fieldList = fields.ToList()
        Return New ReadOnlyCollection(Of ClassField)(fieldList)
    End Function
End Class
End Namespace
