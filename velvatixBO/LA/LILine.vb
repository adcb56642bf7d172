Imports Csla
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Xml.Linq


Namespace LA
''' <summary>
''' One line of an interface definition, keyed by interface code and line number. It is stored as a
''' single XML document in the shared reference table under the "LIL" tag.
''' </summary>
<Serializable()> _
Public Class LILine
    Inherits BusinessBase(Of LILine)
    Implements IGenPartObject
    Implements IComparable

#Region " Fields and Properties "

    '_PSM_DATA
    Dim _extDescriptn1 As String = String.Empty
    ''' <summary>
    ''' These text fields start as empty strings, and the setters and the fetch keep them that way
    ''' instead of Nothing. The Equals call in each setter relies on that, because calling Equals on
    ''' a Nothing field would throw.
    ''' </summary>
    Dim _extDescriptn2 As String = String.Empty
    Dim _extDescriptn3 As String = String.Empty
    Dim _extDescriptn4 As String = String.Empty
    Dim _extDescriptn5 As String = String.Empty
    Dim _extDescriptn6 As String = String.Empty
    ''' <summary>
    ''' The four document-number prefixes and the four document numbers are the only fields in this
    ''' group whose setters call CanWriteProperty. The descriptions, voucher number, date-times,
    ''' extension dates, extension descriptions and memo amount have no write-permission check.
    ''' </summary>
    Dim _docNumPref1 As String = String.Empty
    Dim _docNumPref2 As String = String.Empty
    Dim _docNumPref3 As String = String.Empty
    Dim _docNumPref4 As String = String.Empty
    Dim _docNumber1 As String = String.Empty
    Dim _docNumber2 As String = String.Empty
    Dim _docNumber3 As String = String.Empty
    Dim _docNumber4 As String = String.Empty
    Dim _vchrNum As String = String.Empty
    Dim _doc1Datetime As String = String.Empty
    Dim _doc2Datetime As String = String.Empty
    Dim _doc3Datetime As String = String.Empty
    Dim _doc4Datetime As String = String.Empty
    ''' <summary>
    ''' The extension dates are kept as plain text. Nothing here parses them as dates, so any text a
    ''' caller sets is stored as given, subject only to whatever required or pattern rules the class
    ''' schema supplies.
    ''' </summary>
    Dim _extDate0 As String = String.Empty
    Dim _extDate1 As String = String.Empty
    Dim _extDate2 As String = String.Empty
    Dim _extDate3 As String = String.Empty
    Dim _extDate4 As String = String.Empty
    ''' <summary>
    ''' _extDesc0 to _extDesc4 differ from the _extDescriptn fields: only these five extension
    ''' fields are registered with the selection-list rule in AddSharedCommonRules.
    ''' </summary>
    Dim _extDesc0 As String = String.Empty
    Dim _extDesc1 As String = String.Empty
    Dim _extDesc2 As String = String.Empty
    Dim _extDesc3 As String = String.Empty
    Dim _extDesc4 As String = String.Empty
    Dim _memoAmt As String = String.Empty

    ''' <summary>
    ''' Entity code that scopes every row this object reads or writes.
    ''' </summary>
    Dim _DTB As String = String.Empty

    ''' <summary>
    ''' Table tag for this class's rows in the shared table. ExistsCommand reads it as well.
    ''' </summary>
    Public Const _SUNTB As String = "LIL"
    ''' <summary>
    ''' _liCode and _lineNo are the two key parts. Each is passed through FitRight with width 5, and
    ''' the two results are joined to form the KEY_FIELDS value that fetch, insert, delete and the
    ''' exists check all compare against.
    ''' </summary>
    Dim _liCode As String = String.Empty
    ''' <summary>
    ''' _applyFor is written to and read from the PSM_DATA XML like the other data fields, but its
    ''' setter has no permission check and no rule is registered for it.
    ''' </summary>
    Dim _applyFor As String = String.Empty
    Dim _lineNo As String = String.Empty
    ''' <summary>
    ''' _lookUp names the source of the interfaced records. It is stored in the LOOKUP column rather
    ''' than in the XML, and GetMyTableInfo maps it to the table whose field list the selection-list
    ''' rule searches.
    ''' </summary>
    Dim _lookUp As String = String.Empty
    ''' <summary>
    ''' On fetch, _updated is filled from the UPDATED column, and its Text is what the Updated
    ''' property shows and compares.
    ''' </summary>
    Dim _updated As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate
    ''' <summary>
    ''' The fields from _jrnalType to _analT9 map ledger fields to source values. Each one holds a
    ''' blank, an expression starting with "=", or a field name that must exist in the source's
    ''' selection list, as NotInMyDictionary enforces.
    ''' </summary>
    Dim _jrnalType As String = String.Empty
    Dim _jrnalSrce As String = String.Empty
    Dim _treference As String = String.Empty
    Dim _period As String = String.Empty
    Dim _transDate As String = String.Empty
    Dim _entryDate As String = String.Empty
    Dim _dueDate As String = String.Empty
    Dim _descriptn As String = String.Empty
    Dim _accntCode As String = String.Empty
    Dim _assetCode As String = String.Empty
    Dim _assetSub As String = String.Empty
    Dim _assetInd As String = String.Empty
    Dim _convCode As String = String.Empty
    Dim _otherAmt As String = String.Empty
    Dim _amount As String = String.Empty
    Dim _dc As String = String.Empty
    ''' <summary>
    ''' Each of the ten analysis fields has its own rule registration, and a value is checked only
    ''' when its own property changes or when all rules are checked.
    ''' </summary>
    Dim _analT0 As String = String.Empty
    Dim _analT1 As String = String.Empty
    Dim _analT2 As String = String.Empty
    Dim _analT3 As String = String.Empty
    Dim _analT4 As String = String.Empty
    Dim _analT5 As String = String.Empty
    Dim _analT6 As String = String.Empty
    Dim _analT7 As String = String.Empty
    Dim _analT8 As String = String.Empty
    Dim _analT9 As String = String.Empty

    ''' <summary>
    ''' The workspace fields are saved and loaded like the ledger fields, but no selection-list rule
    ''' is registered for them. Any text therefore passes unless the class schema adds a rule.
    ''' </summary>
    Dim _workSpace0 As String = String.Empty
    Dim _workSpace1 As String = String.Empty
    Dim _workSpace2 As String = String.Empty
    Dim _workSpace3 As String = String.Empty
    Dim _workSpace4 As String = String.Empty
    Dim _workSpace5 As String = String.Empty
    Dim _workSpace6 As String = String.Empty
    Dim _workSpace7 As String = String.Empty
    Dim _workSpace8 As String = String.Empty
    Dim _workSpace9 As String = String.Empty

    Public Function IsEmpty() As Boolean

        ' A line counts as empty when either its code or its lookup is blank.
        Return String.IsNullOrEmpty(_liCode) OrElse String.IsNullOrEmpty(_lookUp)

    End Function

    ''' <summary>
    ''' LI.Exists and LI.GetLI are two separate calls with the same code. The check comes first, so
    ''' GetLI is called only for a code that Exists accepts.
    ''' </summary>
    Public Function GetMyLI() As LI

        ' An unknown code gives the blank LI instead of a fetch attempt.
        If LI.Exists(_liCode) Then
            Return LI.GetLI(_liCode)
        Else
            Return LI.BlankLI
        End If

    End Function

    ''' <summary>
    ''' Deserialization does not run the constructor, so the Handles wiring for
    ''' LILine_PropertyChanged is absent on the deserialized copy. This line attaches it again.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The base class's deserialization work runs before the handler is attached.
        MyBase.OnDeserialized(context)
        AddHandler PropertyChanged, AddressOf LILine_PropertyChanged
    End Sub

    ''' <summary>
    ''' Only a change notification named "LiCode" refreshes the lookup, and every other property
    ''' name is ignored here.
    ''' </summary>
    Private Sub LILine_PropertyChanged(ByVal sender As Object, _
              ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged

        ' Keeps _lookUp in step with the line's LI record. The field is written directly, so no
        ' second PropertyChanged is raised and no LookUp rules run.
        If e.PropertyName.Equals("LiCode") Then
            ' For an unknown code, GetMyLI gives the blank LI, so the lookup takes the blank LI's
            ' value instead of keeping the previous one.
            Me._lookUp = Me.GetMyLI.LookUp
        End If
    End Sub

    ''' <summary>
    ''' Gives a Field for the named ledger field that maps to no source value. GetExpressionFieldOf,
    ''' by contrast, copies this line's own setting for the field.
    ''' </summary>
    Private Function GetDefaultFieldOf(ByVal LedgerField As String) As Field

        GetDefaultFieldOf = New Field("", LedgerField, LedgerField, "", False)
        ' The expression is a quoted empty literal, not a reference to a source field.
        GetDefaultFieldOf.Expression = "''"

    End Function

    ''' <summary>
    ''' The property is read through CallByName. Its value is a String that the setters and the
    ''' fetch keep non-null, so ToString never meets Nothing. A value without a leading "=" is kept
    ''' as it is: "ACCNT_CODE" stays "ACCNT_CODE", and "A=B" also stays unchanged because only the
    ''' start of the text is matched.
    ''' </summary>
    Private Function GetExpressionFieldOf(ByVal LedgerField As String) As Field

        GetExpressionFieldOf = New Field("", LedgerField, LedgerField, "", False)
        ' LedgerField must name a property of this class, for example "AccntCode". Otherwise
        ' CallByName throws.
        GetExpressionFieldOf.Expression = CallByName(Me, LedgerField, CallType.Get).ToString
        ' Only one leading "=" is removed, so "=ACCNT" becomes "ACCNT".
        GetExpressionFieldOf.Expression = Regex.Replace(GetExpressionFieldOf.Expression, "^=", String.Empty)

    End Function

    '_PSM_DATA
    Public Property ExtDescriptn1() As String
        Get
            Return _extDescriptn1
        End Get
        Set(ByVal value As String)
            ' Setters turn Nothing into an empty string, so fields are never Nothing when later
            ' code calls Equals or Trim.
            If value Is Nothing Then
                value = String.Empty
            End If
            ' PropertyHasChanged runs only on a real change, so assigning the same value does not
            ' mark the object dirty.
            If Not _extDescriptn1.Equals(value) Then
                _extDescriptn1 = value
                PropertyHasChanged("ExtDescriptn1")
            End If
        End Set
    End Property
    ''' <summary>
    ''' ExtDescriptn2 to ExtDescriptn6 repeat the ExtDescriptn1 pattern. There is no
    ''' write-permission check, Nothing is stored as empty text, and PropertyHasChanged runs only
    ''' when the new text differs.
    ''' </summary>
    Public Property ExtDescriptn2() As String
        Get
            Return _extDescriptn2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDescriptn2.Equals(value) Then
                _extDescriptn2 = value
                PropertyHasChanged("ExtDescriptn2")
            End If
        End Set
    End Property
    Public Property ExtDescriptn3() As String
        Get
            Return _extDescriptn3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDescriptn3.Equals(value) Then
                _extDescriptn3 = value
                PropertyHasChanged("ExtDescriptn3")
            End If
        End Set
    End Property
    Public Property ExtDescriptn4() As String
        Get
            Return _extDescriptn4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDescriptn4.Equals(value) Then
                _extDescriptn4 = value
                PropertyHasChanged("ExtDescriptn4")
            End If
        End Set
    End Property
    Public Property ExtDescriptn5() As String
        Get
            Return _extDescriptn5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDescriptn5.Equals(value) Then
                _extDescriptn5 = value
                PropertyHasChanged("ExtDescriptn5")
            End If
        End Set
    End Property
    Public Property ExtDescriptn6() As String
        Get
            Return _extDescriptn6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDescriptn6.Equals(value) Then
                _extDescriptn6 = value
                PropertyHasChanged("ExtDescriptn6")
            End If
        End Set
    End Property
    ''' <summary>
    ''' From here through DocNumber4, each setter checks write permission before it stores anything,
    ''' unlike the description setters above.
    ''' </summary>
    Public Property DocNumPref1() As String
        Get
            Return _docNumPref1
        End Get
        Set(ByVal value As String)
            ' Throws when the current user may not write this property, before any value is
            ' stored.
            CanWriteProperty("DocNumPref1", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            ' String.Equals compares ordinally, so a change of case alone, such as "ab" to "AB",
            ' counts as a change and marks the line dirty.
            If Not _docNumPref1.Equals(value) Then
                _docNumPref1 = value
                PropertyHasChanged("DocNumPref1")
            End If
        End Set
    End Property
    Public Property DocNumPref2() As String
        Get
            Return _docNumPref2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNumPref2", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _docNumPref2.Equals(value) Then
                _docNumPref2 = value
                PropertyHasChanged("DocNumPref2")
            End If
        End Set
    End Property
    Public Property DocNumPref3() As String
        Get
            Return _docNumPref3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNumPref3", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _docNumPref3.Equals(value) Then
                _docNumPref3 = value
                PropertyHasChanged("DocNumPref3")
            End If
        End Set
    End Property
    Public Property DocNumPref4() As String
        Get
            Return _docNumPref4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNumPref4", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _docNumPref4.Equals(value) Then
                _docNumPref4 = value
                PropertyHasChanged("DocNumPref4")
            End If
        End Set
    End Property
    Public Property DocNumber1() As String
        Get
            Return _docNumber1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNumber1", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _docNumber1.Equals(value) Then
                _docNumber1 = value
                PropertyHasChanged("DocNumber1")
            End If
        End Set
    End Property
    Public Property DocNumber2() As String
        Get
            Return _docNumber2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNumber2", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _docNumber2.Equals(value) Then
                _docNumber2 = value
                PropertyHasChanged("DocNumber2")
            End If
        End Set
    End Property
    Public Property DocNumber3() As String
        Get
            Return _docNumber3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNumber3", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _docNumber3.Equals(value) Then
                _docNumber3 = value
                PropertyHasChanged("DocNumber3")
            End If
        End Set
    End Property
    Public Property DocNumber4() As String
        Get
            Return _docNumber4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocNumber4", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _docNumber4.Equals(value) Then
                _docNumber4 = value
                PropertyHasChanged("DocNumber4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The voucher number setter follows the ExtDescriptn pattern, with no permission check and no
    ''' rule registered in AddSharedCommonRules.
    ''' </summary>
    Public Property VchrNum() As String
        Get
            Return _vchrNum
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _vchrNum.Equals(value) Then
                _vchrNum = value
                PropertyHasChanged("VchrNum")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The document date-times are plain strings. The setter stores the text exactly as given and
    ''' does not parse it.
    ''' </summary>
    Public Property Doc1Datetime() As String
        Get
            Return _doc1Datetime
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _doc1Datetime.Equals(value) Then
                _doc1Datetime = value
                PropertyHasChanged("Doc1Datetime")
            End If
        End Set
    End Property
    Public Property Doc2Datetime() As String
        Get
            Return _doc2Datetime
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _doc2Datetime.Equals(value) Then
                _doc2Datetime = value
                PropertyHasChanged("Doc2Datetime")
            End If
        End Set
    End Property
    Public Property Doc3Datetime() As String
        Get
            Return _doc3Datetime
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _doc3Datetime.Equals(value) Then
                _doc3Datetime = value
                PropertyHasChanged("Doc3Datetime")
            End If
        End Set
    End Property
    Public Property Doc4Datetime() As String
        Get
            Return _doc4Datetime
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _doc4Datetime.Equals(value) Then
                _doc4Datetime = value
                PropertyHasChanged("Doc4Datetime")
            End If
        End Set
    End Property
    ''' <summary>
    ''' ExtDate0 to ExtDate4 have no selection-list rule, unlike ExtDesc0 to ExtDesc4 below, so a
    ''' change here runs only the rules the class schema supplies.
    ''' </summary>
    Public Property ExtDate0() As String
        Get
            Return _extDate0
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDate0.Equals(value) Then
                _extDate0 = value
                PropertyHasChanged("ExtDate0")
            End If
        End Set
    End Property
    Public Property ExtDate1() As String
        Get
            Return _extDate1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDate1.Equals(value) Then
                _extDate1 = value
                PropertyHasChanged("ExtDate1")
            End If
        End Set
    End Property
    Public Property ExtDate2() As String
        Get
            Return _extDate2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDate2.Equals(value) Then
                _extDate2 = value
                PropertyHasChanged("ExtDate2")
            End If
        End Set
    End Property
    Public Property ExtDate3() As String
        Get
            Return _extDate3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDate3.Equals(value) Then
                _extDate3 = value
                PropertyHasChanged("ExtDate3")
            End If
        End Set
    End Property
    Public Property ExtDate4() As String
        Get
            Return _extDate4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDate4.Equals(value) Then
                _extDate4 = value
                PropertyHasChanged("ExtDate4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Through PropertyHasChanged, each change to ExtDesc0 through ExtDesc4 re-runs
    ''' NotInMyDictionary for that property. A value that is not blank, not an "=" expression and
    ''' not in the source's field list therefore becomes a broken rule at once.
    ''' </summary>
    Public Property ExtDesc0() As String
        Get
            Return _extDesc0
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDesc0.Equals(value) Then
                _extDesc0 = value
                PropertyHasChanged("ExtDesc0")
            End If
        End Set
    End Property
    Public Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDesc1.Equals(value) Then
                _extDesc1 = value
                PropertyHasChanged("ExtDesc1")
            End If
        End Set
    End Property
    Public Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDesc2.Equals(value) Then
                _extDesc2 = value
                PropertyHasChanged("ExtDesc2")
            End If
        End Set
    End Property
    Public Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDesc3.Equals(value) Then
                _extDesc3 = value
                PropertyHasChanged("ExtDesc3")
            End If
        End Set
    End Property
    Public Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _extDesc4.Equals(value) Then
                _extDesc4 = value
                PropertyHasChanged("ExtDesc4")
            End If
        End Set
    End Property
    ''' <summary>
    ''' MemoAmt is text: nothing converts it to a number here, and no selection-list rule applies to
    ''' it.
    ''' </summary>
    Public Property MemoAmt() As String
        Get
            Return _memoAmt
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _memoAmt.Equals(value) Then
                _memoAmt = value
                PropertyHasChanged("MemoAmt")
            End If
        End Set
    End Property

    '_PDF_SCHEMA
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LiCode() As String
        Get
            ' The DataObjectField attribute above marks this key as a primary key that is not an
            ' identity column, for data-bound controls.
            Return _liCode
        End Get

    End Property

    '_PDF_SCHEMA
    Public Property ApplyFor() As String
        Get
            Return _applyFor
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _applyFor.Equals(value) Then
                _applyFor = value
                PropertyHasChanged("ApplyFor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' LiCode and LineNo have no setter. They change only through create, fetch or clone.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As String
        Get
            ' Like LiCode, LineNo is flagged as a primary key for data binding, and the two
            ' together make up the "code:line" id.
            Return _lineNo
        End Get

    End Property

    ''' <summary>
    ''' The setter is Friend, so only code in this assembly can change the lookup through it.
    ''' PropertyHasChanged here runs only the rules registered for LookUp. The selection-list rules
    ''' of the other properties depend on _lookUp, but they are not re-checked until those
    ''' properties change or CheckRules runs.
    ''' </summary>
    Public Property LookUp() As String
        Get
            Return _lookUp
        End Get
        Friend Set(ByVal Value As String)
            CanWriteProperty("LookUp", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _lookUp.Equals(Value) Then
                _lookUp = Value
                PropertyHasChanged("LookUp")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The change test compares the SmartDate's Text with the new value, so only a different text
    ''' form counts as a change.
    ''' </summary>
    Public Property Updated() As String
        Get
            Return _updated.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Updated", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _updated.Text.Equals(Value) Then
                _updated.Text = Value
                PropertyHasChanged("Updated")

            End If
        End Set
    End Property

    ''' <summary>
    ''' From JrnalType through AnalT9, every setter checks write permission and stores Nothing as
    ''' empty text. On a real change it calls PropertyHasChanged, which re-runs NotInMyDictionary
    ''' for that property and raises PropertyChanged.
    ''' </summary>
    Public Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JrnalType", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _jrnalType.Equals(Value) Then
                _jrnalType = Value
                PropertyHasChanged("JrnalType")
            End If
        End Set
    End Property
    Public Property JrnalSrce() As String
        Get
            Return _jrnalSrce
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("JrnalSrce", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _jrnalSrce.Equals(Value) Then
                _jrnalSrce = Value
                PropertyHasChanged("JrnalSrce")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A leading space set here is kept, and a fetch keeps it too. A value such as " =REF" with a
    ''' leading space is not treated as an expression by the rule, because the "^=" pattern only
    ''' matches an equals sign at the very start, so it is looked up in the field list instead.
    ''' </summary>
    Public Property Treference() As String
        Get
            Return _treference
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Treference", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _treference.Equals(Value) Then
                _treference = Value
                PropertyHasChanged("Treference")
            End If
        End Set
    End Property
    Public Property Period() As String
        Get
            Return _period
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Period", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _period.Equals(Value) Then
                _period = Value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    Public Property TransDate() As String
        Get
            Return _transDate
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TransDate", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _transDate.Equals(Value) Then
                _transDate = Value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property
    Public Property EntryDate() As String
        Get
            Return _entryDate
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("EntryDate", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _entryDate.Equals(Value) Then
                _entryDate = Value
                PropertyHasChanged("EntryDate")
            End If
        End Set
    End Property
    Public Property DueDate() As String
        Get
            Return _dueDate
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DueDate", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _dueDate.Equals(Value) Then
                _dueDate = Value
                PropertyHasChanged("DueDate")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Like Treference, Descriptn is only end-trimmed on fetch, so leading spaces set here survive
    ''' a save and reload.
    ''' </summary>
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Descriptn", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Example: "=ACCNT" or a blank value passes the rule without any lookup. "ACCNT" passes only
    ''' if SelectionList.ContainsField finds it among the fields of the table that GetMyTableInfo
    ''' gives for this line's lookup.
    ''' </summary>
    Public Property AccntCode() As String
        Get
            Return _accntCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _accntCode.Equals(Value) Then
                _accntCode = Value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property
    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AssetCode", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _assetCode.Equals(Value) Then
                _assetCode = Value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    Public Property AssetSub() As String
        Get
            Return _assetSub
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AssetSub", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _assetSub.Equals(Value) Then
                _assetSub = Value
                PropertyHasChanged("AssetSub")
            End If
        End Set
    End Property

    Public Property AssetInd() As String
        Get
            Return _assetInd
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AssetInd", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _assetInd.Equals(Value) Then
                _assetInd = Value
                PropertyHasChanged("AssetInd")
            End If
        End Set
    End Property

    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ConvCode", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _convCode.Equals(Value) Then
                _convCode = Value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    Public Property OtherAmt() As String
        Get
            Return _otherAmt
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("OtherAmt", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _otherAmt.Equals(Value) Then
                _otherAmt = Value
                PropertyHasChanged("OtherAmt")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Amount holds a source field name or an expression, not a number, and no decimal conversion
    ''' happens here.
    ''' </summary>
    Public Property Amount() As String
        Get
            Return _amount
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Amount", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _amount.Equals(Value) Then
                _amount = Value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' D_C is checked like Amount: any value that is neither blank nor an "=" expression must be
    ''' one of the source table's fields.
    ''' </summary>
    Public Property D_C() As String
        Get
            Return _dc
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("D_C", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _dc.Equals(Value) Then
                _dc = Value
                PropertyHasChanged("D_C")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each analysis setter triggers only its own rule, so changing AnalT0 does not re-check AnalT1
    ''' to AnalT9.
    ''' </summary>
    Public Property AnalT0() As String
        Get
            Return _analT0
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT0", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT0.Equals(Value) Then
                _analT0 = Value
                PropertyHasChanged("AnalT0")
            End If
        End Set
    End Property

    Public Property AnalT1() As String
        Get
            Return _analT1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT1", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT1.Equals(Value) Then
                _analT1 = Value
                PropertyHasChanged("AnalT1")
            End If
        End Set
    End Property

    Public Property AnalT2() As String
        Get
            Return _analT2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT2", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT2.Equals(Value) Then
                _analT2 = Value
                PropertyHasChanged("AnalT2")
            End If
        End Set
    End Property

    Public Property AnalT3() As String
        Get
            Return _analT3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT3", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT3.Equals(Value) Then
                _analT3 = Value
                PropertyHasChanged("AnalT3")
            End If
        End Set
    End Property

    Public Property AnalT4() As String
        Get
            Return _analT4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT4", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT4.Equals(Value) Then
                _analT4 = Value
                PropertyHasChanged("AnalT4")
            End If
        End Set
    End Property

    Public Property AnalT5() As String
        Get
            Return _analT5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT5", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT5.Equals(Value) Then
                _analT5 = Value
                PropertyHasChanged("AnalT5")
            End If
        End Set
    End Property

    Public Property AnalT6() As String
        Get
            Return _analT6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT6", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT6.Equals(Value) Then
                _analT6 = Value
                PropertyHasChanged("AnalT6")
            End If
        End Set
    End Property

    Public Property AnalT7() As String
        Get
            Return _analT7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT7", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT7.Equals(Value) Then
                _analT7 = Value
                PropertyHasChanged("AnalT7")
            End If
        End Set
    End Property

    Public Property AnalT8() As String
        Get
            Return _analT8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT8", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT8.Equals(Value) Then
                _analT8 = Value
                PropertyHasChanged("AnalT8")
            End If
        End Set
    End Property

    Public Property AnalT9() As String
        Get
            Return _analT9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalT9", True)
            If Value Is Nothing Then
                Value = String.Empty
            End If
            If Not _analT9.Equals(Value) Then
                _analT9 = Value
                PropertyHasChanged("AnalT9")
            End If
        End Set
    End Property

    '_PDF_SCHEMA
    Public Property WorkSpace0() As String
        Get
            ' The workspace setters check write permission like the ledger-field setters do.
            ' PropertyHasChanged finds no selection-list rule for them, only whatever rule the
            ' class schema adds.
            Return _workSpace0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace0", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace0.Equals(value) Then
                _workSpace0 = value
                PropertyHasChanged("WorkSpace0")
            End If
        End Set
    End Property

    Public Property WorkSpace1() As String
        Get
            Return _workSpace1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace1", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace1.Equals(value) Then
                _workSpace1 = value
                PropertyHasChanged("WorkSpace1")
            End If
        End Set
    End Property

    Public Property WorkSpace2() As String
        Get
            Return _workSpace2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace2", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace2.Equals(value) Then
                _workSpace2 = value
                PropertyHasChanged("WorkSpace2")
            End If
        End Set
    End Property

    Public Property WorkSpace3() As String
        Get
            Return _workSpace3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace3", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace3.Equals(value) Then
                _workSpace3 = value
                PropertyHasChanged("WorkSpace3")
            End If
        End Set
    End Property

    Public Property WorkSpace4() As String
        Get
            Return _workSpace4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace4", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace4.Equals(value) Then
                _workSpace4 = value
                PropertyHasChanged("WorkSpace4")
            End If
        End Set
    End Property

    Public Property WorkSpace5() As String
        Get
            Return _workSpace5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace5", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace5.Equals(value) Then
                _workSpace5 = value
                PropertyHasChanged("WorkSpace5")
            End If
        End Set
    End Property

    Public Property WorkSpace6() As String
        Get
            Return _workSpace6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace6", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace6.Equals(value) Then
                _workSpace6 = value
                PropertyHasChanged("WorkSpace6")
            End If
        End Set
    End Property

    '_PDF_SCHEMA
    Public Property WorkSpace7() As String
        Get
            Return _workSpace7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace7", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace7.Equals(value) Then
                _workSpace7 = value
                PropertyHasChanged("WorkSpace7")
            End If
        End Set
    End Property

    Public Property WorkSpace8() As String
        Get
            Return _workSpace8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace8", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace8.Equals(value) Then
                _workSpace8 = value
                PropertyHasChanged("WorkSpace8")
            End If
        End Set
    End Property

    '_PDF_SCHEMA
    Public Property WorkSpace9() As String
        Get
            Return _workSpace9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WorkSpace9", True)
            If value Is Nothing Then
                value = String.Empty
            End If
            If Not _workSpace9.Equals(value) Then
                _workSpace9 = value
                PropertyHasChanged("WorkSpace9")
            End If
        End Set
    End Property
    '_PDF_SCHEMA
#End Region

#Region " Factory Methods called by Projects "

#Region " GetIdValue "
#Region "18.PBObject.vm"

    '18b.IDP.vm
    Protected Overrides Function GetIdValue() As Object

        ' The id is "code:line" with both parts trimmed. It is the format that every id-parsing
        ' method here splits on the colon, so a colon inside either key would split it in the
        ' wrong place.
        Return String.Format("{0}:{1}", _liCode.Trim, _lineNo.Trim)

    End Function

    ''' <summary>
    ''' IDObject is converted with ToString first, so an id string in "code:line" form is expected,
    ''' and Nothing throws NullReferenceException. Both sides are trimmed before comparing, so " AB
    ''' :10" and "AB:10" compare as equal.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        Dim pID As String = IDObject.ToString
        ' Splits an id such as "AB:10" into "AB" (the start of the text up to the first colon) and
        ' "10" (the text after a colon). An id with no colon gives one match, so reading index 1
        ' throws ArgumentOutOfRangeException. "AB:" gives an empty line number, and anything after
        ' a second colon is ignored. The same pattern is used in NewBO, GetBO, CloneLILine and
        ' CloneBO, so all of them must agree with the format GetIdValue builds.
        Dim _pIDparts As MatchCollection = Regex.Matches(pID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim _pliCode As String = _pIDparts(0).Value.Trim
        Dim _plineNo As String = _pIDparts(1).Value.Trim

        '_PBObject_manual_update
        If _liCode.Trim < _pliCode Then
            Return -1
        ElseIf _liCode.Trim > _pliCode Then
            Return 1
        End If

        ' When both trimmed parts are equal on the two sides, the result is 0.
        If _lineNo.Trim < _plineNo Then
            Return -1
        ElseIf _lineNo.Trim > _plineNo Then
            Return 1
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Example: a lookup stored as " GRN " matches after trimming and gives "POD", while a lookup
    ''' stored as "XYZ " is returned as "XYZ " with its trailing space.
    ''' </summary>
    Public Function GetMyTableInfo() As String

        ' GRN and AINV lines use the POD table's field list. Comparison uses the trimmed lookup,
        ' but any other lookup is returned exactly as stored.
        If _lookUp.Trim = "GRN" OrElse _lookUp.Trim = "AINV" Then
            Return "POD"
        Else
            Return _lookUp
        End If

    End Function

#End Region
#End Region


#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Because target is constrained to LILine, the rule can be registered through the generic
    ''' AddRule overload and still read the target's private _lookUp field.
    ''' </summary>
    Private Shared Function NotInMyDictionary(Of ChildType As {LILine})(ByVal target As ChildType, _
                                             ByVal e As RuleArgs) As Boolean

        ' The property is read by its name, so every name registered with this rule must be a
        ' public readable property of LILine.
        Dim targetString As String = CStr(CallByName(target, e.PropertyName, CallType.Get))

        ' A value starting with "=" is an expression, and a blank or whitespace-only value means
        ' the field is unused. Both pass without a lookup in the selection list.
        If targetString.MatchesRegExp("^=|^[\s]*$", True) Then Return True

        Dim _tableInfo As TableInfo = Nothing
        ' An unknown source fails the rule. The message shows the raw _lookUp, so a "GRN" line is
        ' reported as "GRN" even though "POD" was the table searched.
        If Not TableInfoList.ContainsCode(target.GetMyTableInfo, _tableInfo) Then
            e.Description = String.Format(SatResourceProxy.ResStr("Source {0} is not interfaceable"), target._lookUp)
            Return False
        End If

        Dim _field As Field = Nothing
        ' The value must be one of the fields the selection list offers for this line's source
        ' table. Otherwise the rule fails and the message asks for a pick from the list.
        If Not SelectionList.ContainsField(target.GetMyTableInfo, targetString, _field) Then
            e.Description = _
            String.Format(SatResourceProxy.ResStr("Value {0} of {1} is not valid for interface.{2} Select {1} from the list"), targetString, e.PropertyName, Environment.NewLine)
            Return False
        End If

        ' Reaching this line means the value is a field that the selection list offers for this
        ' line's source table.
        Return True

    End Function

    ''' <summary>
    ''' LiCode uses the shared LIInfoList rule, under which an empty code passes and any other code
    ''' must be in the cached interface list of the current entity. LiCode has no setter, so this
    ''' rule is evaluated when CheckRules runs, as it does on create and on clone.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        'Shared rules for Begin Edit and ValididationRules: BusinessRule ValidationExpression AsyncValidationRules   
        '_CALRITRA_rules_manual_update
        ValidationRules.AddRule(AddressOf LIInfoList.ContainsCode, "LiCode", 1)
        ' Only the properties registered here are checked against the source's selection list. All
        ' of them use priority 1.
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "JrnalType", 1)
        ' The same shared method is registered once per property name, and e.PropertyName tells
        ' NotInMyDictionary which property to read. Adding a ledger field to the rule means adding
        ' one line here with its exact property name.
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "JrnalSrce", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "Treference", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "Period", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "TransDate", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "EntryDate", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "DueDate", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "Descriptn", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AccntCode", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AssetCode", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AssetSub", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AssetInd", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "ConvCode", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "OtherAmt", 1)

        ' Amount and D_C share the rule. A literal such as "100" is not an expression, so it
        ' passes only if the source's field list contains a field named "100".
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "Amount", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "D_C", 1)

        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT0", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT1", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT2", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT3", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT4", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT5", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT6", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT7", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT8", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "AnalT9", 1)

        ' The ExtDesc fields get the rule, while the ExtDescriptn, ExtDate, DocNumber, DocNumPref,
        ' MemoAmt, ApplyFor and workspace fields do not.
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "ExtDesc0", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "ExtDesc1", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "ExtDesc2", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "ExtDesc3", 1)
        ValidationRules.AddRule(Of LILine)(AddressOf NotInMyDictionary(Of LILine), "ExtDesc4", 1)
        '_CALRITRA_rules_manual_update

    End Sub

    ''' <summary>
    ''' Rules are added in this order: the shared rules first, then each schema field's required and
    ''' pattern rules, then whatever the base class adds.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        'Shared rules for Begin Edit and ValididationRules: BusinessRule ValidationExpression AsyncValidationRules   

        AddSharedCommonRules()

        ' Required and pattern rules come from the class schema's field list, not from code here.
        For Each _rule As ClassField In ClassSchema(Of LILine)._fieldList

            If _rule.Required Then
                ' Required fields get priority 0, so that check runs ahead of the priority-1 rules
                ' registered for the same property.
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _rule.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(_rule.RegexPattern) Then

                ' The pattern travels in RegExRuleArgs together with the field name, so each field
                ' is matched against its own pattern at priority 1.
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                                        New CommonRules.RegExRuleArgs(_rule.FieldName, _rule.RegexPattern), 1)

            End If

        Next

        MyBase.AddBusinessRules()

    End Sub
#End Region

#Region "BOFactory.vm"

#Region "Constructors"

    '6a.Constructors
    '10a.New
    'Inheritor can not call this Default Ctor 
    Private Sub New()

        ' The entity code is taken when the object is constructed, and all later fetch, insert and
        ' delete calls on this instance use it.
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode

    End Sub
#End Region

#Region "BlankFactoryMethods"

    ''' <summary>
    ''' Returns a line with empty keys, not fetched and with no rules checked.
    ''' </summary>
    Public Shared Function BlankLILine() As LILine

        ' The private constructor runs here, so even a blank line takes the current entity code
        ' into _DTB.
        Return New LILine

    End Function

#End Region

#Region "NewFactoryMethods"

    Public Shared Function NewLILine(ByVal pLiCode As String, ByVal pLineNo As String) As LILine

        ' The key is checked against the database for the current entity code, and an existing key
        ' stops creation here.
        If KeyDuplicated(pLiCode, pLineNo) Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("LILine"))
        End If
        ' The create runs locally, and no data is read until a fetch or save.
        Return DataPortal.Create(Of LILine)(New Criteria(pLiCode, pLineNo))

    End Function


#Region " implement IGenPartObject "

    ''' <summary>
    ''' Example: "AB:10" gives code "AB" and line "10". "AB" alone has no second match, so it throws
    ''' before NewLILine is called.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As LILine

        Dim _pIDparts As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        ' Trimming each part lets " AB : 10 " and "AB:10" name the same key.
        Dim _pliCode As String = _pIDparts(0).Value.Trim
        Dim _plineNo As String = _pIDparts(1).Value.Trim

        Return NewLILine(_pliCode, _plineNo)

    End Function

#End Region

#End Region

#Region "GetFactoryMethods"

    Public Shared Function GetLILine(ByVal pLiCode As String, ByVal pLineNo As String) As LILine

        ' A key with no stored row still returns an object, with all fields empty.
        Return DataPortal.Fetch(Of LILine)(New Criteria(pLiCode, pLineNo))

    End Function


#Region " implement IGenPartObject "

    ''' <summary>
    ''' The id is split the same way as in NewBO, so "AB:10" fetches code "AB", line "10".
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As LILine

        Dim _pIDparts As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim _pliCode As String = _pIDparts(0).Value.Trim
        Dim _plineNo As String = _pIDparts(1).Value.Trim

        Return GetLILine(_pliCode, _plineNo)

    End Function

#End Region

#End Region

#Region "DeleteFactoryMethods"
    ''' <summary>
    ''' The data portal builds a fresh instance to run DataPortal_Delete, and that instance's
    ''' constructor reads the current entity code. The delete is therefore scoped to the entity that
    ''' is current at that moment, and the keys are used exactly as passed.
    ''' </summary>
    Public Shared Sub DeleteLILine(ByVal pLiCode As String, ByVal pLineNo As String)

        DataPortal.Delete(New Criteria(pLiCode, pLineNo))

    End Sub
#End Region


#Region "SaveMethods"

    Public Overrides Function Save() As LILine

        ' A save is refused when nothing changed or when any rule is broken.
        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("LILine")))
        ' Commits any pending BeginEdit levels, so they are saved rather than left open.
        ApplyEdit()

        ' The cache is cleared before the save starts, so it is already cleared if the save
        ' throws.
        LILineInfoList.InvalidateCache()
        ' The base Save returns the saved object, and callers must carry on with that return value
        ' rather than this instance.
        Return MyBase.Save()

    End Function

    ''' <summary>
    ''' This instance method copies the current line under the keys in the id. For example, "AB:20"
    ''' called on line AB:10 gives an unsaved copy keyed AB and 20.
    ''' </summary>
    Public Function CloneLILine(ByVal ID As String) As LILine

        Dim _pIDparts As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim _pLiCode As String = _pIDparts(0).Value.Trim
        Dim _pLineNo As String = _pIDparts(1).Value.Trim

        ' Return the clone
        Return CloneLILine(_pLiCode, _pLineNo)

    End Function

    Public Function CloneLILine(ByVal pLiCode As String, ByVal pLineNo As String) As LILine

        ' Clone copies all fields, including _lookUp and _DTB. The new keys are set directly, so
        ' _lookUp is not refreshed for the new code.
        Dim _Clone As LILine = Clone()
        '_CALRITRA_rules.vm
        _Clone._liCode = pLiCode
        _Clone._lineNo = pLineNo
        ' Marks the copy as new and dirty, so its save goes through DataPortal_Insert.
        _Clone.MarkNew()

        ' Rules are run against the copy's own values before it is returned.
        _Clone.ValidationRules.CheckRules()
        ' ApplyEdit commits any BeginEdit level that the copy carried over from this line, so the
        ' copy starts with none open.
        _Clone.ApplyEdit()
        Return _Clone

    End Function
#End Region

#Region "DataPortal Methods"

    '9a.Base.CTOR.vm
    <RunLocal()> _
     Private Sub DataPortal_Create(ByVal criteria As Criteria)

        'SerialCall
        _liCode = criteria._liCode
        ' Keys are taken from the criteria exactly as given. NewBO trims them first, but a direct
        ' NewLILine call keeps any spaces.
        _lineNo = criteria._lineNo
        ' The lookup must be set before CheckRules, because the selection-list rule picks its
        ' source table from _lookUp. The blank LI's lookup applies when the code does not exist.
        _lookUp = LI.BlankLI.LookUp
        If LI.Exists(_liCode) Then _lookUp = LI.GetLI(_liCode).LookUp

        ' Runs all rules at once, so a newly created line shows its broken rules before any edit.
        ValidationRules.CheckRules()

    End Sub

    '9b.Base.CTOR.vm
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Dim crit As Criteria = criteria

        ' The data context is disposed at the end of the Using block, after every matching row has
        ' been read.
        Using dctx = ContextManager(Of REF_DATADataContext).GetDataContext

            'Select _PSM_DATA_xml_Fields_Into_VB_Fields
            Dim _PSM_DATA_xml As XElement
            ' Rows in the shared table are told apart by entity code (_DTB) and table tag (_SUNTB
            ' = "LIL"). Every read, write and delete filters on both.
            Dim _selectResult = From _LILine In dctx.DataContext.velvatix_RFMSCs
                 Where _LILine.VELVATIX_DB = _DTB AndAlso
                 _LILine.VELVATIX_TB = _SUNTB AndAlso
                 _LILine.KEY_FIELDS = FitRight(crit._liCode, 5, " "c) & _
                                      FitRight(crit._lineNo, 5, " "c)

            ' If no row matches, the loop never runs and every field keeps its empty default, so
            ' IsEmpty returns True for the result. If several rows matched, the fields would end
            ' up holding the last row's values.
            For Each _row In _selectResult

                ' The keys are cut from KEY_FIELDS with the class schema's layout for _liCode and
                ' _lineNo, and their trailing spaces are removed.
                _liCode = ClassSchema(Of LILine).GetSubData("_liCode", _row.KEY_FIELDS).TrimEnd
                _lineNo = ClassSchema(Of LILine).GetSubData("_lineNo", _row.KEY_FIELDS).TrimEnd
                ' LOOKUP is read from its own column, not from the XML, and it is trimmed on both
                ' sides.
                _lookUp = _row.LOOKUP.Trim
                ' The stored date text is assigned to the SmartDate's Text, and Updated later
                ' returns that same Text.
                _updated.Text = _row.UPDATED.Trim

                ' XElement.Parse throws on blank or malformed PSM_DATA, and the fetch fails with
                ' it.
                _PSM_DATA_xml = XElement.Parse(_row.PSM_DATA.Trim) ' PSM_data

                ' Value on Descendants returns Nothing when the element is absent, so a stored
                ' line without a given element still loads.
                _jrnalType = Nz(_PSM_DATA_xml.Descendants(XName.Get("_jrnalType")).Value, String.Empty).Trim()
                _jrnalSrce = Nz(_PSM_DATA_xml.Descendants(XName.Get("_jrnalSrce")).Value, String.Empty).Trim()
                ' Treference and Descriptn keep their leading spaces (TrimEnd only). Every other
                ' field is trimmed on both sides.
                _treference = Nz(_PSM_DATA_xml.Descendants(XName.Get("_treference")).Value, String.Empty).TrimEnd()
                _period = Nz(_PSM_DATA_xml.Descendants(XName.Get("_period")).Value, String.Empty).Trim()
                _transDate = Nz(_PSM_DATA_xml.Descendants(XName.Get("_transDate")).Value, String.Empty).Trim()
                _entryDate = Nz(_PSM_DATA_xml.Descendants(XName.Get("_entryDate")).Value, String.Empty).Trim()
                _dueDate = Nz(_PSM_DATA_xml.Descendants(XName.Get("_dueDate")).Value, String.Empty).Trim()
                _descriptn = Nz(_PSM_DATA_xml.Descendants(XName.Get("_descriptn")).Value, String.Empty).TrimEnd()
                _accntCode = Nz(_PSM_DATA_xml.Descendants(XName.Get("_accntCode")).Value, String.Empty).Trim()
                _assetCode = Nz(_PSM_DATA_xml.Descendants(XName.Get("_assetCode")).Value, String.Empty).Trim()
                _assetSub = Nz(_PSM_DATA_xml.Descendants(XName.Get("_assetSub")).Value, String.Empty).Trim()
                _assetInd = Nz(_PSM_DATA_xml.Descendants(XName.Get("_assetInd")).Value, String.Empty).Trim()
                _convCode = Nz(_PSM_DATA_xml.Descendants(XName.Get("_convCode")).Value, String.Empty).Trim()
                _otherAmt = Nz(_PSM_DATA_xml.Descendants(XName.Get("_otherAmt")).Value, String.Empty).Trim()
                _amount = Nz(_PSM_DATA_xml.Descendants(XName.Get("_amount")).Value, String.Empty).Trim()
                _dc = Nz(_PSM_DATA_xml.Descendants(XName.Get("_dc")).Value, String.Empty).Trim()
                _analT0 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT0")).Value, String.Empty).Trim()
                _analT1 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT1")).Value, String.Empty).Trim()
                _analT2 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT2")).Value, String.Empty).Trim()
                _analT3 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT3")).Value, String.Empty).Trim()
                _analT4 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT4")).Value, String.Empty).Trim()
                _analT5 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT5")).Value, String.Empty).Trim()
                _analT6 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT6")).Value, String.Empty).Trim()
                _analT7 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT7")).Value, String.Empty).Trim()
                _analT8 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT8")).Value, String.Empty).Trim()
                _analT9 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_analT9")).Value, String.Empty).Trim()

                _workSpace0 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace0")).Value, String.Empty).Trim()
                _workSpace1 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace1")).Value, String.Empty).Trim()
                _workSpace2 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace2")).Value, String.Empty).Trim()
                _workSpace3 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace3")).Value, String.Empty).Trim()
                _workSpace4 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace4")).Value, String.Empty).Trim()
                _workSpace5 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace5")).Value, String.Empty).Trim()
                _workSpace6 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace6")).Value, String.Empty).Trim()
                _workSpace7 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace7")).Value, String.Empty).Trim()
                _workSpace8 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace8")).Value, String.Empty).Trim()
                _workSpace9 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_workSpace9")).Value, String.Empty).Trim()

                _extDescriptn1 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDescriptn1")).Value, String.Empty).Trim()
                _extDescriptn2 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDescriptn2")).Value, String.Empty).Trim()
                _extDescriptn3 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDescriptn3")).Value, String.Empty).Trim()
                _extDescriptn4 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDescriptn4")).Value, String.Empty).Trim()
                _extDescriptn5 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDescriptn5")).Value, String.Empty).Trim()
                _extDescriptn6 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDescriptn6")).Value, String.Empty).Trim()
                _extDesc0 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDesc0")).Value, String.Empty).Trim()
                _extDesc1 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDesc1")).Value, String.Empty).Trim()
                _extDesc2 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDesc2")).Value, String.Empty).Trim()
                _extDesc3 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDesc3")).Value, String.Empty).Trim()
                _extDesc4 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDesc4")).Value, String.Empty).Trim()
                _extDate0 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDate0")).Value, String.Empty).Trim()
                _extDate1 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDate1")).Value, String.Empty).Trim()
                _extDate2 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDate2")).Value, String.Empty).Trim()
                _extDate3 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDate3")).Value, String.Empty).Trim()
                _extDate4 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_extDate4")).Value, String.Empty).Trim()
                _docNumber1 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_docNumber1")).Value, String.Empty).Trim()
                _docNumber2 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_docNumber2")).Value, String.Empty).Trim()
                _docNumber3 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_docNumber3")).Value, String.Empty).Trim()
                _docNumber4 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_docNumber4")).Value, String.Empty).Trim()
                _docNumPref1 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_docNumPref1")).Value, String.Empty).Trim()
                _docNumPref2 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_docNumPref2")).Value, String.Empty).Trim()
                _docNumPref3 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_docNumPref3")).Value, String.Empty).Trim()
                _docNumPref4 = Nz(_PSM_DATA_xml.Descendants(XName.Get("_docNumPref4")).Value, String.Empty).Trim()
                _memoAmt = Nz(_PSM_DATA_xml.Descendants(XName.Get("_memoAmt")).Value, String.Empty).Trim()

                ' _applyFor is read last, and DataPortal_Insert also writes its element last.
                _applyFor = Nz(_PSM_DATA_xml.Descendants(XName.Get("_applyFor")).Value, String.Empty).Trim()

            Next
        End Using

    End Sub

    ''' <summary>
    ''' Builds one XML element per stored field, then writes the whole row with one
    ''' velvatix_RFMSC_InsertUpdate call. The call passes the entity code, the "LIL" tag, the padded
    ''' key, the trimmed lookup, today's date and the XML text.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using dctx = ContextManager(Of REF_DATADataContext).GetDataContext

            Dim _PSM_DATA_xml As XElement
            ' The root is named "LIQD" and starts with empty content. The fetch finds elements
            ' with Descendants, so reading does not depend on the root's name.
            _PSM_DATA_xml = New XElement(XName.Get("LIQD"), "")

            ' The element names written here must match the names read in DataPortal_Fetch. A name
            ' changed on one side only makes that value load as empty.
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_jrnalType"), _jrnalType))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_jrnalSrce"), _jrnalSrce))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_treference"), _treference))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_period"), _period))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_transDate"), _transDate))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_entryDate"), _entryDate))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_dueDate"), _dueDate))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_descriptn"), _descriptn))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_accntCode"), _accntCode))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_assetCode"), _assetCode))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_assetSub"), _assetSub))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_assetInd"), _assetInd))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_convCode"), _convCode))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_otherAmt"), _otherAmt))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_amount"), _amount))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_dc"), _dc))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT0"), _analT0))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT1"), _analT1))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT2"), _analT2))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT3"), _analT3))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT4"), _analT4))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT5"), _analT5))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT6"), _analT6))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT7"), _analT7))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT8"), _analT8))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_analT9"), _analT9))

            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace0"), _workSpace0))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace1"), _workSpace1))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace2"), _workSpace2))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace3"), _workSpace3))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace4"), _workSpace4))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace5"), _workSpace5))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace6"), _workSpace6))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace7"), _workSpace7))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace8"), _workSpace8))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_workSpace9"), _workSpace9))

            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDescriptn1"), _extDescriptn1))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDescriptn2"), _extDescriptn2))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDescriptn3"), _extDescriptn3))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDescriptn4"), _extDescriptn4))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDescriptn5"), _extDescriptn5))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDescriptn6"), _extDescriptn6))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDesc0"), _extDesc0))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDesc1"), _extDesc1))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDesc2"), _extDesc2))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDesc3"), _extDesc3))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDesc4"), _extDesc4))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDate0"), _extDate0))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDate1"), _extDate1))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDate2"), _extDate2))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDate3"), _extDate3))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_extDate4"), _extDate4))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_docNumber1"), _docNumber1))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_docNumber2"), _docNumber2))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_docNumber3"), _docNumber3))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_docNumber4"), _docNumber4))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_docNumPref1"), _docNumPref1))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_docNumPref2"), _docNumPref2))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_docNumPref3"), _docNumPref3))
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_docNumPref4"), _docNumPref4))
            '_PSM_DATA_from_vbFields_to_xml
            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_memoAmt"), _memoAmt))

            _PSM_DATA_xml.InsertUpdate(New XElement(XName.Get("_applyFor"), _applyFor))

            ' The UPDATED column is always written with today's date. The _updated value held on
            ' the object is not what gets stored.
            dctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _
                                                     _SUNTB, _
                                                     FitRight(_liCode, 5, " "c) & _
                                                     FitRight(_lineNo, 5, " "c), _
                                                      _lookUp.Trim, _
                                                     ToSunDate(Today), _
                                                     _PSM_DATA_xml.ToString)
            ' Returning inside the Using block still disposes the data context.
            Return

        End Using

    End Sub

    Protected Overrides Sub DataPortal_Update()

        ' An update and an insert both go through the same InsertUpdate call, keyed by _DTB,
        ' _SUNTB and KEY_FIELDS.
        DataPortal_Insert()

    End Sub

    ''' <summary>
    ''' For a clone, these are the keys that CloneLILine set, not the keys of the line it was copied
    ''' from.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()

        ' Deletes by the object's own current key.
        DataPortal_Delete(New Criteria(_liCode, _lineNo))

    End Sub

    ''' <summary>
    ''' The key filter is the same one DataPortal_Fetch uses, so a delete removes exactly the row
    ''' that a fetch with these keys would read.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        Dim crit As Criteria = criteria

        Using dctx = ContextManager(Of REF_DATADataContext).GetDataContext

            Dim filterTable As IQueryable(Of velvatix_RFMSC) = _
            From _LILine In dctx.DataContext.velvatix_RFMSCs _
            Where _
             _LILine.VELVATIX_DB = _DTB AndAlso _
             _LILine.VELVATIX_TB = _SUNTB AndAlso _
            _LILine.KEY_FIELDS = FitRight(crit._liCode, 5, " "c) & _
                                      FitRight(crit._lineNo, 5, " "c)

            ' When nothing matches, no row is deleted and no error is raised.
            dctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(filterTable)

            ' The rows queued by DeleteAllOnSubmit are removed from the database only when
            ' SubmitChanges runs.
            dctx.DataContext.SubmitChanges()

        End Using

    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)

        ' Only the server-side cache is cleared here, after every data portal call. The
        ' client-side cache is cleared in Save.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            'BO_DataPortal_Complete

            LILineInfoList.InvalidateCache()

        End If

    End Sub

#End Region

#Region "Implement IGeneral..."

    '10b.ID..

    '18Ba.ID...
    'in this case item is a CALRITRABject
    Public Shared Function Exists(ByVal ID As String) As Boolean

        'Is it in the list 
        Dim _info As LILineInfo = Nothing
        ' ID is in the "code:line" form that GetIdValue produces.
        Return LILineInfoList.ContainsID(ID, _info)

    End Function

    '11i.CreateObjectIDcriteria... 
    '12a.ExistsObjectIDcriteria... 
    Public Shared Function KeyDuplicated(ByVal pLiCode As String, _
                                         ByVal pLineNo As String) As Boolean

        ' This runs a database query through the data portal. Exists below answers from the cached
        ' info list instead, so the two can differ until the cache refreshes.
        Dim retVal = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pLiCode, pLineNo))
        ' The result is read from the command object that the data portal returns, not from the
        ' one passed in.
        Return retVal.Exists

    End Function

    ''' <summary>
    ''' The id is split as in NewBO, so "AB:20" gives a copy of this line keyed AB and 20, returned
    ''' as Object for the IGenPartObject interface.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO

        Dim _pIDparts As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim _pLiCode As String = _pIDparts(0).Value.Trim
        Dim _pLineNo As String = _pIDparts(1).Value.Trim

        Return CloneLILine(_pLiCode, _pLineNo)

    End Function

    ''' <summary>
    ''' This method does not use the current instance: it fetches the line for the given id, just as
    ''' the shared GetBO does.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO

        Return GetBO(id)

    End Function

    ''' <summary>
    ''' A new array is built on each call, so a caller that changes the array affects no other
    ''' caller.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands

        Return New String() {"Create", "Amend", "Examine", "Delete", "Copy", "TransferIn", "TransferOut", "Document", "|", "Test"}

    End Function

    ''' <summary>
    ''' Returns the namespace-qualified type name, and myName applies Leaf to this same text.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName

        Return GetType(LILine).ToString

    End Function

    Public Function myName() As String Implements IGenPartObject.myName

        Return GetType(LILine).ToString.Leaf

    End Function

    ''' <summary>
    ''' Returns the cached LILineInfoList, which Save and the server-side data portal completion
    ''' both clear.
    ''' </summary>
    Public Function myQueryList() As IList Implements IGenPartObject.myQueryList

        Return LILineInfoList.GetLILineInfoList

    End Function
#End Region

    ''' <summary>
    ''' Passed through the data portal, so it must stay serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        ''' <summary>
        ''' The fields are public so that DataPortal_Create, DataPortal_Fetch and DataPortal_Delete
        ''' can read the keys, which are held exactly as passed, untrimmed.
        ''' </summary>
        Public _liCode As String = String.Empty
        Public _lineNo As String = String.Empty

        Public Sub New(ByVal pLiCode As String, _
                       ByVal pLineNo As String)

            _liCode = pLiCode
            _lineNo = pLineNo

        End Sub

    End Class

    '=========================================================================== 
    ''41.ExistsImplementation... 
    '...BO.Exists... 
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty

        Public _liCode As String = String.Empty
        Public _lineNo As String = String.Empty

        ''' <summary>
        ''' Stays False until DataPortal_Execute sets it.
        ''' </summary>
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                ' return the method execution result
                Return mExists
            End Get
        End Property
        Public Sub New(ByVal pLiCode As String, _
                       ByVal pLineNo As String)

            ' The entity code is captured where the command is built and travels with it, so the
            ' check uses the caller's code.
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode


            _liCode = pLiCode
            _lineNo = pLineNo

        End Sub
        ''' <summary>
        ''' Counts rows with the same entity code, "LIL" tag and padded key that DataPortal_Fetch
        ''' uses, so a True result means GetLILine would find that row for the same entity code.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()

            Using dctx = ContextManager(Of REF_DATADataContext).GetDataContext

                Dim _selectResult = From _row In dctx.DataContext.velvatix_RFMSCs
                                    Where _row.VELVATIX_DB = _DTB AndAlso _
                                          _row.VELVATIX_TB = LILine._SUNTB AndAlso _
                                          _row.KEY_FIELDS = FitRight(_liCode, 5, " "c) & _
                                                      FitRight(_lineNo, 5, " "c)

                ' True when at least one row has this key for the entity code and the "LIL" tag.
                mExists = _selectResult.Count > 0
            End Using

        End Sub

    End Class
    '=========================================================================== 
#End Region

End Class

End Namespace
