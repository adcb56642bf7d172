' Holds one record kind of a reference table as an editable CSLA business object, keyed by a code
' within the business entity captured when the object is built. Its settings are stored as
' attributes of one XML element in the row's PSM_DATA column: DataPortal_Fetch reads them back and
' DataPortal_Insert writes them. The related query object is kept twice, as XML text in _myQd and
' as a parsed object in _Qd that is built lazily. Save writes the parsed object back to text
' before the data portal persists the row. The flags also control which columns DecorateSourceData
' adds to a query's selection.
Imports System.Linq.Expressions
Imports Csla
Imports System.Data.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.LA
Imports velvatix.BO.PS

Namespace CO
<Serializable()> _
Public Class ALS
    Inherits BusinessBase(Of ALS)
    Implements velvatix.Helper.IGenPartObject, System.IComparable


    ''' <summary>
    ''' Business entity code taken from velvatixContext in the constructor; fetch, insert and delete
    ''' all filter or write by this value, not by the entity current at call time.
    ''' </summary>
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Stored in VELVATIX_TB to tell ALS rows apart from other record kinds in the same table.
    ''' </summary>
    Friend Const zv As String = "ALS"

    ''' <summary>
    ''' Key of the record, compared against KEY_FIELDS; fetch trims it, and CloneALS trims the new
    ''' code before assigning it.
    ''' </summary>
    Private _alsCode As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _sourceDTB As String = String.Empty
    Private _sourceLDG As String = String.Empty

    ''' <summary>
    ''' When True, DecorateSourceData replaces the whole selection with "*" and ignores every Cons
    ''' flag.
    ''' </summary>
    Private _transLevel As Boolean = False

    ''' <summary>
    ''' Each Cons flag defaults to True, and a True flag means DecorateSourceData does not add the
    ''' matching LA column to the selection.
    ''' </summary>
    Private _consAccnt As Boolean = True
    Private _consT0 As Boolean = True
    Private _consT1 As Boolean = True
    Private _consT2 As Boolean = True
    Private _consT3 As Boolean = True
    Private _consT4 As Boolean = True
    Private _consT5 As Boolean = True
    Private _consT6 As Boolean = True
    Private _consT7 As Boolean = True
    Private _consT8 As Boolean = True
    Private _consT9 As Boolean = True

    ''' <summary>
    ''' Filled only from the UPDATED column during fetch; nothing in this class writes it back.
    ''' </summary>
    Private _updated As String = String.Empty
    ''' <summary>
    ''' XML text of the query object; it is the only form that gets persisted.
    ''' </summary>
    Private _myQd As String = String.Empty
    ''' <summary>
    ''' Parsed cache of _myQd, built on first read of MyQD; Nothing means it must be rebuilt.
    ''' </summary>
    Private _Qd As QD = Nothing



#Region "  Properties  "

    ''' <summary>
    ''' Marks the code as the primary key, not an identity column, for data-bound designers.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AlsCode() As String
        Get
            Return _alsCode
        End Get
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            ' The True argument makes CanWriteProperty throw when writing is not allowed, instead
            ' of returning False.
            CanWriteProperty("Descriptn", True)
            ' Normalizing Nothing to empty keeps the Equals call below from running on a null and
            ' keeps the stored value non-null.
            If Value Is Nothing Then Value = String.Empty
            ' PropertyHasChanged runs only on a real change, so assigning the same value neither
            ' marks the object dirty nor reruns rules.
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property SourceDTB() As String
        Get
            Return _sourceDTB
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("SourceDTB", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _sourceDTB.Equals(Value) Then
                _sourceDTB = Value
                PropertyHasChanged("SourceDTB")
            End If
        End Set
    End Property

    Public Property SourceLDG() As String
        Get
            Return _sourceLDG
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("SourceLDG", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _sourceLDG.Equals(Value) Then
                _sourceLDG = Value
                PropertyHasChanged("SourceLDG")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each Boolean setter follows the same pattern as the string setters: check write access, then
    ''' mark dirty only when the value actually differs.
    ''' </summary>
    Public Property TransLevel() As Boolean
        Get
            Return _transLevel
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("TransLevel", True)
            If _transLevel.Equals(Value) = False Then
                _transLevel = Value
                PropertyHasChanged("TransLevel")
            End If
        End Set
    End Property

    Public Property ConsAccnt() As Boolean
        Get
            Return _consAccnt
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsAccnt", True)
            If _consAccnt.Equals(Value) = False Then
                _consAccnt = Value
                PropertyHasChanged("ConsAccnt")
            End If
        End Set
    End Property

    Public Property ConsT0() As Boolean
        Get
            Return _consT0
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT0", True)
            If _consT0.Equals(Value) = False Then
                _consT0 = Value
                PropertyHasChanged("ConsT0")
            End If
        End Set
    End Property

    Public Property ConsT1() As Boolean
        Get
            Return _consT1
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT1", True)
            If _consT1.Equals(Value) = False Then
                _consT1 = Value
                PropertyHasChanged("ConsT1")
            End If
        End Set
    End Property

    Public Property ConsT2() As Boolean
        Get
            Return _consT2
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT2", True)
            If _consT2.Equals(Value) = False Then
                _consT2 = Value
                PropertyHasChanged("ConsT2")
            End If
        End Set
    End Property

    Public Property ConsT3() As Boolean
        Get
            Return _consT3
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT3", True)
            If _consT3.Equals(Value) = False Then
                _consT3 = Value
                PropertyHasChanged("ConsT3")
            End If
        End Set
    End Property

    Public Property ConsT4() As Boolean
        Get
            Return _consT4
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT4", True)
            If _consT4.Equals(Value) = False Then
                _consT4 = Value
                PropertyHasChanged("ConsT4")
            End If
        End Set
    End Property

    Public Property ConsT5() As Boolean
        Get
            Return _consT5
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT5", True)
            If _consT5.Equals(Value) = False Then
                _consT5 = Value
                PropertyHasChanged("ConsT5")
            End If
        End Set
    End Property

    Public Property ConsT6() As Boolean
        Get
            Return _consT6
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT6", True)
            If _consT6.Equals(Value) = False Then
                _consT6 = Value
                PropertyHasChanged("ConsT6")
            End If
        End Set
    End Property

    Public Property ConsT7() As Boolean
        Get
            Return _consT7
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT7", True)
            If _consT7.Equals(Value) = False Then
                _consT7 = Value
                PropertyHasChanged("ConsT7")
            End If
        End Set
    End Property

    Public Property ConsT8() As Boolean
        Get
            Return _consT8
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT8", True)
            If _consT8.Equals(Value) = False Then
                _consT8 = Value
                PropertyHasChanged("ConsT8")
            End If
        End Set
    End Property

    Public Property ConsT9() As Boolean
        Get
            Return _consT9
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("ConsT9", True)
            If _consT9.Equals(Value) = False Then
                _consT9 = Value
                PropertyHasChanged("ConsT9")
            End If
        End Set
    End Property


    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property

    ''' <summary>
    ''' Raw XML of the query object; changing it discards the parsed cache so the next read of MyQD
    ''' parses the new text.
    ''' </summary>
    Public Property MyQdText() As String
        Get
            Return _myQd
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _myQd.Equals(Value) Then
                _myQd = Value
                ' Clearing the cache here is what keeps MyQD and MyQdText in step; without it MyQD
                ' would keep returning the object parsed from the old text.
                _Qd = Nothing
                PropertyHasChanged("MyQdText")
            End If
        End Set
    End Property


#End Region

#Region " Derived from BusinessBase<T> "

#Region "  Public Shared Methods "

    ''' <summary>
    ''' The code is the identity CSLA uses for Equals and GetHashCode on business objects.
    ''' </summary>
    Protected Overloads Overrides Function GetIdValue() As Object
        Return _alsCode
    End Function

    ''' <summary>
    ''' Compares trimmed codes with VB string comparison, e.g. code "AB " against "AC" compares "AB"
    ''' with "AC" and returns -1; a Nothing argument throws on ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim compareKey As String = IDObject.ToString()

        Dim temp As String = compareKey.Trim
        If _alsCode.Trim < temp Then Return -1                                          ' key is smaller
        If _alsCode.Trim > temp Then Return 1                                           ' key is bigger
        Return 0                                                                        ' key is same
    End Function

#End Region

#End Region

    ''' <summary>
    ''' For each filter whose code looks like an analysis field, finds the analysis identifier
    ''' inside that code and adds its description from NDInfoList; a Nothing argument returns
    ''' without doing anything.
    ''' </summary>
    Public Shared Sub DecorateAnalysisDescriptions( _
          ByRef pQD As QD)

        Dim ID As String
        Dim Descriptn As String

        If pQD Is Nothing Then Return

        For Each lFL As Field In pQD.Filters

            ' The same alternation is used both to test and to extract, so a code passes only when
            ' one of the lookbehind prefixes or the Nc/NC pattern fits.
            If lFL.MyCode.MatchesRegExp("(?<=ANAL_)[A-Z][0-9]$" & _
                             "|(?<=ANAL)[A-Z][0-9]$" & _
                                "|(?<=Anal)[A-Z][0-9]$" & _
                               "|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)" & _
                                "|(?<=[\\\/])[A-Z][0-9]$" & _
                                    "|^Nc.+[0-9]$" & _
                                    "|^NC.+[0-9]$" & _
                        "|(?<=AnalDesc)[A-Z][0-9]$", True) Then

                ' Regex.Match returns the leftmost match. For "LA\ANAL_T3" no alternative fits at
                ' the "A" after the backslash, because "N" is not a digit, so the first hit is
                ' "T3" via the ANAL_ lookbehind. A code such as "NcX1" matches whole.
                ID = Text.RegularExpressions.Regex.Match(lFL.MyCode, "(?<=ANAL_)[A-Z][0-9]$" & _
                                                                 "|(?<=ANAL)[A-Z][0-9]$" & _
                                                                    "|(?<=Anal)[A-Z][0-9]$" & _
                                                                    "|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)" & _
                                                                   "|(?<=[\\\/])[A-Z][0-9]$" & _
                                                                        "|^Nc.+[0-9]$" & _
                                                                        "|^NC.+[0-9]$" & _
                                                            "|(?<=AnalDesc)[A-Z][0-9]$").Value

                ' An empty value means the case-sensitive Match found nothing even though the
                ' earlier test passed, so the filter is left undecorated.
                If Not String.IsNullOrEmpty(ID) Then
                    Descriptn = NDInfoList.GetDescription(ID)
                    lFL.DecorateDescriptn(Descriptn)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rewrites the selection of the given query so it lists the columns this object needs from LA;
    ''' pQD must not be Nothing.
    ''' </summary>
    Public Sub DecorateSourceData(ByRef pQD As QD)
        ' At transaction level every column is wanted, so the existing selection is dropped
        ' completely.
        If Me.TransLevel Then
            pQD.Selected.Clear()
            pQD.AddSelectedField("*")
        Else
            ' Matching fields are gathered first and removed in a second loop, because removing
            ' inside the first loop would change the collection being enumerated.
            Dim analFields As New List(Of Field)
            For Each fld As Field In pQD.Selected
                If fld.MyCode.StartsWith("ANAL_T") Then analFields.Add(fld)
            Next
            For Each fld As Field In analFields
                pQD.Selected.Remove(fld)
            Next

            ' CONV_CODE is always added. Each column whose Cons flag is False is added after it;
            ' e.g. with only ConsAccnt and ConsT2 False, the added fields are CONV_CODE,
            ' ACCNT_CODE and ANAL_T2.
            pQD.AddSelectedField("LA\CONV_CODE")

            If Not Me.ConsAccnt Then pQD.AddSelectedField("LA\ACCNT_CODE")

            If Not Me.ConsT0 Then pQD.AddSelectedField("LA\ANAL_T0")
            If Not Me.ConsT1 Then pQD.AddSelectedField("LA\ANAL_T1")
            If Not Me.ConsT2 Then pQD.AddSelectedField("LA\ANAL_T2")
            If Not Me.ConsT3 Then pQD.AddSelectedField("LA\ANAL_T3")
            If Not Me.ConsT4 Then pQD.AddSelectedField("LA\ANAL_T4")
            If Not Me.ConsT5 Then pQD.AddSelectedField("LA\ANAL_T5")
            If Not Me.ConsT6 Then pQD.AddSelectedField("LA\ANAL_T6")
            If Not Me.ConsT7 Then pQD.AddSelectedField("LA\ANAL_T7")
            If Not Me.ConsT8 Then pQD.AddSelectedField("LA\ANAL_T8")
            If Not Me.ConsT9 Then pQD.AddSelectedField("LA\ANAL_T9")

        End If
    End Sub


#Region "  My Query Design  "

    ''' <summary>
    ''' The getter parses _myQd on first use. If parsing or QD.GetQD throws for any reason, the
    ''' getter falls back to BlankQD, so it never returns Nothing.
    ''' </summary>
    Public Property MyQD() As QD
        Get
            If _Qd Is Nothing Then
                Try

                    Dim result As XElement = XElement.Parse(_myQd)
                    _Qd = QD.GetQD(result)
                    ' The description shown on the query always comes from this object's
                    ' Descriptn, not from the stored XML.
                    _Qd.Descriptn = _descriptn.ToUnicode

                Catch ex As Exception
                    _Qd = BlankQD()
                End Try
            End If
            Return _Qd
        End Get
        Set(ByVal Value As QD)
            ' The setter only updates the cache; _myQd is refreshed from it in Save, so a new
            ' value is persisted only through Save.
            If Value Is Nothing Then Value = BlankQD()
            _Qd = Value
            PropertyHasChanged("MyQD")
        End Set
    End Property


    ''' <summary>
    ''' Builds the default query for this code: sums of AMOUNT and OTHER_AMT from LA, with filters
    ''' on PERIOD and ACCNT_CODE.
    ''' </summary>
    Private Function BlankQD() As QD
        Dim result As QD = QD.BlankQD(_alsCode)
        result.Descriptn = _descriptn.ToUnicode
        result.AnalQ0 = "LA"
        result.AddSelectedAgregatedField("SUM", "LA\AMOUNT")
        result.AddSelectedAgregatedField("SUM", "LA\OTHER_AMT")

        result.AddFilter("LA\PERIOD", "SP", "C", "C")
        result.AddFilter("LA\ACCNT_CODE", "", "0", "Z")
        Return result
    End Function
#End Region

#Region "Validation"


#Region " Validation Rules "

    ''' <summary>
    ''' An empty source entity passes; otherwise DBInfoList.ContainsCode decides, using the rule
    ''' arguments to find the property value and report a failure.
    ''' </summary>
    Private Shared Function ValidSourceDTB(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pls As ALS = CType(Target, ALS)
        If String.IsNullOrEmpty(pls._sourceDTB) Then Return True
        Return DBInfoList.ContainsCode(Target, e)
    End Function

    ''' <summary>
    ''' Empty, or the value "A", always passes. The check then depends on SourceDTB: when it is
    ''' empty, the ledger is checked by BDInfoList.ContainsCode; otherwise it must be one of that
    ''' entity's BDInfo codes.
    ''' </summary>
    Private Shared Function ValidSourceLDG(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim pls As ALS = CType(Target, ALS)

        If String.IsNullOrEmpty(pls._sourceLDG) Then Return True
        If pls._sourceLDG = "A" Then Return True

        Dim be As String = Nz(pls._sourceDTB, velvatixContext.CurrentBECode)

        If String.IsNullOrEmpty(pls._sourceDTB) Then
            Return BDInfoList.ContainsCode(Target, e)
        End If

        Dim bdil As BDInfoList = BDInfoList.GetBDInfoListOfEntity(pls._sourceDTB)
        Dim bdList = From x As BDInfo In bdil Select x.Code

        If bdList.Contains(pls._sourceLDG) Then Return True
        ' The failure text names both codes, e.g. entity X1 with ledger L9 gives "Business Entity
        ' X1 doesn't have budget ledger L9".
        e.Description = String.Format("Business Entity {0} doesn't have budget ledger {1}", pls._sourceDTB, pls._sourceLDG)
        Return False


    End Function

    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf ALS.ValidSourceDTB, "SourceDTB")
        ValidationRules.AddRule(AddressOf ALS.ValidSourceLDG, "SourceLDG")

        ' Rechecks SourceLDG whenever SourceDTB is checked, because the ledger's validity depends
        ' on which entity is chosen.
        ValidationRules.AddDependantProperty("SourceDTB", "SourceLDG")
    End Sub

    ''' <summary>
    ''' Adds the two source rules, then required and regex rules taken from the class schema's field
    ''' list for each field that declares them.
    ''' </summary>
    Protected Overloads Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        For Each field As ClassField In ClassSchema(Of ALS)._fieldList
            If field.Required Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, field.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(field.RegexPattern) Then
                ' Priority 1 puts the pattern check after the required check at priority 0, which
                ' CSLA runs first.
                ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, _
                    New Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern), 1)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

#End Region

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Private so instances come only from the factory methods or the data portal; the entity code
    ''' is fixed at this moment.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Returns an object with default values and an empty code, without touching the data portal or
    ''' running rules.
    ''' </summary>
    Public Shared Function BlankALS() As ALS
        Return New ALS
    End Function

    ''' <summary>
    ''' Queries the database directly through ExistsCommand and refuses an existing code with a
    ''' SecurityException before creating the object.
    ''' </summary>
    Public Shared Function NewALS(ByVal pAlsCode As String) As ALS
        If KeyDuplicated(pAlsCode) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("ALS")))
        End If
        Return DataPortal.Create(Of ALS)(New Criteria(pAlsCode))
    End Function

    ''' <summary>
    ''' If no row matches, the object comes back with its default values and an empty code rather
    ''' than throwing.
    ''' </summary>
    Public Shared Function GetALS(ByVal pAlsCode As String) As ALS
        Return DataPortal.Fetch(Of ALS)(New Criteria(pAlsCode))
    End Function

    Public Shared Sub DeleteALS(ByVal pAlsCode As String)
        DataPortal.Delete(New Criteria(pAlsCode))
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Refuses to save an unchanged or invalid object. Before the base save runs Insert or Update,
    ''' it serializes the current query object into _myQd, so changes made only through MyQD get
    ''' persisted.
    ''' </summary>
    Public Overloads Overrides Function Save() As ALS

        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("ALS")))

        Me._myQd = MyQD.ToXElement("", "").ToString
        Me.ApplyEdit()
        ' The cached list is cleared before the save so later reads reload it.
        ALSInfoList.InvalidateCache()

        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Reading MyQD here may parse _myQd, so validity also covers the query being usable for SQL.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return MyBase.IsValid AndAlso MyQD.IsValidForSQL
        End Get
    End Property

    ''' <summary>
    ''' Edits to the query object count as changes, even when no property of this object changed.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return MyBase.IsDirty OrElse MyQD.IsDirty
        End Get
    End Property

    ''' <summary>
    ''' Deep-copies this object, gives the copy the trimmed new code and marks it new, so saving it
    ''' inserts a separate row; a Nothing ID throws on Trim.
    ''' </summary>
    Public Function CloneALS(ByVal ID As String) As ALS
        Dim tmpBO As ALS

        tmpBO = Clone()
        Dim newId As String = ID.Trim

        tmpBO._alsCode = newId
        tmpBO.MarkNew()
        tmpBO.ApplyEdit()

        Return tmpBO

    End Function

#End Region

#Region "Data Access"

    <Serializable()> _
       Private Class Criteria
        Public _alsCode As String = String.Empty

        Public Sub New(ByVal pAlsCode As String)
            _alsCode = pAlsCode
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client, since it only sets the code and runs the rules.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _alsCode = criteria._alsCode
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Dim crit As Criteria = criteria
        Using Ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            ' A row is identified by entity, record kind and exact key; with several matches the
            ' last one processed wins.
            Dim result = From x As velvatix_RFMSC In Ctx.DataContext.velvatix_RFMSCs _
                Where x.VELVATIX_DB = _DTB AndAlso x.VELVATIX_TB = zv AndAlso x.KEY_FIELDS = crit._alsCode
            For Each pls As velvatix_RFMSC In result

                ' The update stamp and code are set before parsing, so they survive a parse
                ' failure.
                Dim dat As String = pls.PSM_DATA.TrimEnd()
                _alsCode = pls.KEY_FIELDS.Trim
                _updated = pls.UPDATED

                ' Attributes are read in order, and a missing Boolean attribute makes CBool of an
                ' empty string throw. For example, a row without _transLevel loads every earlier
                ' field, then logs the error and leaves TransLevel at False.
                Try
                    Dim info As XElement = XElement.Parse(dat)

                    _descriptn = Nz(info.@_descriptn, String.Empty).TrimEnd()
                    _consAccnt = CBool(Nz(info.@_consAccnt, String.Empty).Trim)

                    _sourceDTB = Nz(info.@_sourceDTB, String.Empty).Trim

                    _sourceLDG = Nz(info.@_sourceLDG, String.Empty).Trim


                    _consT0 = CBool(Nz(info.@_consT0, String.Empty).Trim)
                    _consT1 = CBool(Nz(info.@_consT1, String.Empty).Trim)
                    _consT2 = CBool(Nz(info.@_consT2, String.Empty).Trim)
                    _consT3 = CBool(Nz(info.@_consT3, String.Empty).Trim)
                    _consT4 = CBool(Nz(info.@_consT4, String.Empty).Trim)
                    _consT5 = CBool(Nz(info.@_consT5, String.Empty).Trim)
                    _consT6 = CBool(Nz(info.@_consT6, String.Empty).Trim)
                    _consT7 = CBool(Nz(info.@_consT7, String.Empty).Trim)
                    _consT8 = CBool(Nz(info.@_consT8, String.Empty).Trim)
                    _consT9 = CBool(Nz(info.@_consT9, String.Empty).Trim)

                    _myQd = Nz(info.@_myQd, String.Empty).Trim

                    _transLevel = CBool(Nz(info.@_transLevel, String.Empty).Trim)

                Catch ex As Exception
                    TextLogger.Log("Parsing ALS failed. row data: {0}", dat)
                    TextLogger.Log(ex)
                End Try

            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes every persisted field as an attribute of one ALS element, using the same names that
    ''' fetch reads. Booleans are written as "true"/"false", which CBool reads back.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using Ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext

            Dim id As String = _alsCode

            Dim pls As XElement = <ALS></ALS>

            With pls

                .SetAttributeValue("_descriptn", _descriptn)

                .SetAttributeValue("_sourceDTB", _sourceDTB)
                .SetAttributeValue("_sourceLDG", _sourceLDG)

                .SetAttributeValue("_consAccnt", _consAccnt)

                .SetAttributeValue("_consT0", _consT0)
                .SetAttributeValue("_consT1", _consT1)
                .SetAttributeValue("_consT2", _consT2)
                .SetAttributeValue("_consT3", _consT3)
                .SetAttributeValue("_consT4", _consT4)
                .SetAttributeValue("_consT5", _consT5)
                .SetAttributeValue("_consT6", _consT6)
                .SetAttributeValue("_consT7", _consT7)
                .SetAttributeValue("_consT8", _consT8)
                .SetAttributeValue("_consT9", _consT9)

                .SetAttributeValue("_myQd", _myQd)

                .SetAttributeValue("_transLevel", _transLevel)

            End With
            ' Update calls this same method, so new and existing objects are written through one
            ' stored-procedure call with today's date converted by ToSunDate.
            Ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, zv, id, "", Today.ToSunDate, pls.ToString)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes by this object's own code, using the same criteria path as the shared DeleteALS.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_alsCode))
    End Sub

    <Serializable()> _
    Private Class ExistsCommand : Inherits CommandBase
        Public _DTB As String = String.Empty
        Public _alsCode As String = String.Empty
        Private mExists As Boolean

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(ByVal pAlsCode As String)
            ' The entity code is captured where the command is built, then carried with the
            ' serialized command to where DataPortal_Execute runs.
            _DTB = velvatixContext.CurrentBECode
            _alsCode = pAlsCode
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using Ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim result = From x As velvatix_RFMSC In Ctx.DataContext.velvatix_RFMSCs Where x.VELVATIX_DB = _DTB AndAlso x.VELVATIX_TB = zv AndAlso x.KEY_FIELDS = _alsCode

                mExists = result.Count > 0
            End Using
        End Sub
    End Class

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Dim crit As Criteria = criteria
        Using Ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Every matching row is removed, then changes are submitted in one call.
            Dim result = From x As velvatix_RFMSC In Ctx.DataContext.velvatix_RFMSCs Where x.VELVATIX_DB = _DTB AndAlso x.VELVATIX_TB = zv AndAlso x.KEY_FIELDS = crit._alsCode

            Ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(result)
            Ctx.DataContext.SubmitChanges()

        End Using
    End Sub

    ''' <summary>
    ''' Clears the cached list after each server-side data portal call, so a create, fetch, save or
    ''' delete made there is reflected in the next list read.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            ALSInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from the cached ALSInfoList, unlike KeyDuplicated, which asks the database; the two
    ''' can differ until the cache is invalidated.
    ''' </summary>
    Public Shared Function Exists(ByVal pAlsCode As String) As Boolean
        Dim dummy As ALSInfo = Nothing
        Return ALSInfoList.ContainsCode(pAlsCode, dummy)
    End Function

    Public Shared Function KeyDuplicated(ByVal pAlsCode As String) As Boolean
        Return DataPortal.Execute(New ExistsCommand(pAlsCode)).Exists
    End Function

#End Region

#Region "IGenPartObject"

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneALS(newId)
    End Function

    Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Returns the standard reference commands followed by a "|" entry and a "Test" command.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Dim commands As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands.ToList
        commands.Add("|")
        commands.Add("Test")
        Return commands.ToArray
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(ALS).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(ALS).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return ALSInfoList.GetALSInfoList
    End Function

    ''' <summary>
    ''' Trims the code before fetching, so " X1 " and "X1" load the same row; a Nothing ID throws.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As ALS
        Dim theId As String = ID.Trim
        Return GetALS(theId)
    End Function

    ''' <summary>
    ''' Trims the code, then creates through NewALS, so an existing code is still refused.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As ALS
        Dim theId As String = ID.Trim
        Return NewALS(theId)
    End Function

#End Region
End Class
End Namespace
