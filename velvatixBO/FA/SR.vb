' Keeps one ratio-code record for CSLA: a code of up to three characters, a name and sixty integer
' ratios, with rules that flag codes over three characters and ratios whose text is not all
' digits. Static factories go through the CSLA data portal to the DataPortal_ methods, which open
' a connection, call stored procedures and pass the context code captured by the constructor as
' @SUN_DB. Loading cuts the stored RATIO_DATA text into five-character slices, one per ratio.
' Saving rebuilds a 330-character record from the padded name and zero-filled ratios. Save clears
' the SRInfoList cache before the base save picks insert or update, and the IGenPartObject members
' expose the same load and list calls through that interface.
Imports System.Text
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient

Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace FA
''' <summary>
''' Serializable because the CSLA data portal and Clone copy the whole object, private fields
''' included, by serialization.
''' </summary>
<Serializable()> _
Public Class SR
    Inherits BusinessBase(Of SR)
    Implements velvatix.Helper.IGenPartObject

    Private Const STR_SPR As String = "SPR"
    ''' <summary>
    ''' Resource key used for the name in the INVALID message, and the value myName returns.
    ''' </summary>
    Private Const STR_SR As String = "SR"

#Region " Business Properties and Methods "
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Key of the record. Only DataPortal_Create, FetchObject and CloneSR write it, since RatioCode
    ''' has no setter.
    ''' </summary>
    Private _ratioCode As String = String.Empty
    Private _ratioName As String = String.Empty
    ''' <summary>
    ''' Fixed-width text holding the ratios. FetchObject slices it, and AddInsertParameters rebuilds
    ''' it on each insert or update.
    ''' </summary>
    Private _ratioData As String = String.Empty

    ''' <summary>
    ''' The sixty ratios start at zero, so a new object, or one whose stored text ran short, keeps 0
    ''' for each ratio not read. Each ratio is written as exactly five digits, so only values from 0
    ''' to 99999 produce a record that saves.
    ''' </summary>
    Private _ratio1 As Integer = 0
    Private _ratio2 As Integer = 0
    Private _ratio3 As Integer = 0
    Private _ratio4 As Integer = 0
    Private _ratio5 As Integer = 0
    Private _ratio6 As Integer = 0
    Private _ratio7 As Integer = 0
    Private _ratio8 As Integer = 0
    Private _ratio9 As Integer = 0
    Private _ratio10 As Integer = 0
    Private _ratio11 As Integer = 0
    Private _ratio12 As Integer = 0
    Private _ratio13 As Integer = 0
    Private _ratio14 As Integer = 0
    Private _ratio15 As Integer = 0
    Private _ratio16 As Integer = 0
    Private _ratio17 As Integer = 0
    Private _ratio18 As Integer = 0
    Private _ratio19 As Integer = 0
    Private _ratio20 As Integer = 0
    Private _ratio21 As Integer = 0
    Private _ratio22 As Integer = 0
    Private _ratio23 As Integer = 0
    Private _ratio24 As Integer = 0
    Private _ratio25 As Integer = 0
    Private _ratio26 As Integer = 0
    Private _ratio27 As Integer = 0
    Private _ratio28 As Integer = 0
    Private _ratio29 As Integer = 0
    Private _ratio30 As Integer = 0
    Private _ratio31 As Integer = 0
    Private _ratio32 As Integer = 0
    Private _ratio33 As Integer = 0
    Private _ratio34 As Integer = 0
    Private _ratio35 As Integer = 0
    Private _ratio36 As Integer = 0
    Private _ratio37 As Integer = 0
    Private _ratio38 As Integer = 0
    Private _ratio39 As Integer = 0
    Private _ratio40 As Integer = 0
    Private _ratio41 As Integer = 0
    Private _ratio42 As Integer = 0
    Private _ratio43 As Integer = 0
    Private _ratio44 As Integer = 0
    Private _ratio45 As Integer = 0
    Private _ratio46 As Integer = 0
    Private _ratio47 As Integer = 0
    Private _ratio48 As Integer = 0
    Private _ratio49 As Integer = 0
    Private _ratio50 As Integer = 0
    Private _ratio51 As Integer = 0
    Private _ratio52 As Integer = 0
    Private _ratio53 As Integer = 0
    Private _ratio54 As Integer = 0
    Private _ratio55 As Integer = 0
    Private _ratio56 As Integer = 0
    Private _ratio57 As Integer = 0
    Private _ratio58 As Integer = 0
    Private _ratio59 As Integer = 0
    Private _ratio60 As Integer = 0

    ''' <summary>
    ''' The sixty RatioN properties share one pattern. The setter leaves early on an equal value, so
    ''' a no-op does not mark the object dirty. Otherwise it stores the value and calls
    ''' PropertyHasChanged, which marks the object dirty and reruns the rules registered under that
    ''' property name. The name string must match the property exactly, or the rule for it is not
    ''' rerun.
    ''' </summary>
    Public Property Ratio1() As Integer
        Get
            Return _ratio1
        End Get
        Set(ByVal Value As Integer)
            ' Compares through the getter, which returns the same field. For example, setting 42
            ' when it already holds 42 returns here and IsDirty is unchanged.
            If Ratio1 = Value Then Exit Property
            _ratio1 = Value
            PropertyHasChanged("Ratio1")
        End Set
    End Property
    Public Property Ratio2() As Integer
        Get
            Return _ratio2
        End Get
        Set(ByVal Value As Integer)
            If Ratio2 = Value Then Exit Property
            _ratio2 = Value
            PropertyHasChanged("Ratio2")
        End Set
    End Property
    Public Property Ratio3() As Integer
        Get
            Return _ratio3
        End Get
        Set(ByVal Value As Integer)
            If Ratio3 = Value Then Exit Property
            _ratio3 = Value
            PropertyHasChanged("Ratio3")
        End Set
    End Property
    Public Property Ratio4() As Integer
        Get
            Return _ratio4
        End Get
        Set(ByVal Value As Integer)
            If Ratio4 = Value Then Exit Property
            _ratio4 = Value
            PropertyHasChanged("Ratio4")
        End Set
    End Property
    Public Property Ratio5() As Integer
        Get
            Return _ratio5
        End Get
        Set(ByVal Value As Integer)
            If Ratio5 = Value Then Exit Property
            _ratio5 = Value
            PropertyHasChanged("Ratio5")
        End Set
    End Property
    Public Property Ratio6() As Integer
        Get
            Return _ratio6
        End Get
        Set(ByVal Value As Integer)
            If Ratio6 = Value Then Exit Property
            _ratio6 = Value
            PropertyHasChanged("Ratio6")
        End Set
    End Property
    Public Property Ratio7() As Integer
        Get
            Return _ratio7
        End Get
        Set(ByVal Value As Integer)
            If Ratio7 = Value Then Exit Property
            _ratio7 = Value
            PropertyHasChanged("Ratio7")
        End Set
    End Property
    Public Property Ratio8() As Integer
        Get
            Return _ratio8
        End Get
        Set(ByVal Value As Integer)
            If Ratio8 = Value Then Exit Property
            _ratio8 = Value
            PropertyHasChanged("Ratio8")
        End Set
    End Property
    Public Property Ratio9() As Integer
        Get
            Return _ratio9
        End Get
        Set(ByVal Value As Integer)
            If Ratio9 = Value Then Exit Property
            _ratio9 = Value
            PropertyHasChanged("Ratio9")
        End Set
    End Property
    Public Property Ratio10() As Integer
        Get
            Return _ratio10
        End Get
        Set(ByVal Value As Integer)
            If Ratio10 = Value Then Exit Property
            _ratio10 = Value
            PropertyHasChanged("Ratio10")
        End Set
    End Property
    Public Property Ratio11() As Integer
        Get
            Return _ratio11
        End Get
        Set(ByVal Value As Integer)
            If Ratio11 = Value Then Exit Property
            _ratio11 = Value
            PropertyHasChanged("Ratio11")
        End Set
    End Property
    Public Property Ratio12() As Integer
        Get
            Return _ratio12
        End Get
        Set(ByVal Value As Integer)
            If Ratio12 = Value Then Exit Property
            _ratio12 = Value
            PropertyHasChanged("Ratio12")
        End Set
    End Property
    Public Property Ratio13() As Integer
        Get
            Return _ratio13
        End Get
        Set(ByVal Value As Integer)
            If Ratio13 = Value Then Exit Property
            _ratio13 = Value
            PropertyHasChanged("Ratio13")
        End Set
    End Property
    Public Property Ratio14() As Integer
        Get
            Return _ratio14
        End Get
        Set(ByVal Value As Integer)
            If Ratio14 = Value Then Exit Property
            _ratio14 = Value
            PropertyHasChanged("Ratio14")
        End Set
    End Property
    Public Property Ratio15() As Integer
        Get
            Return _ratio15
        End Get
        Set(ByVal Value As Integer)
            If Ratio15 = Value Then Exit Property
            _ratio15 = Value
            PropertyHasChanged("Ratio15")
        End Set
    End Property
    Public Property Ratio16() As Integer
        Get
            Return _ratio16
        End Get
        Set(ByVal Value As Integer)
            If Ratio16 = Value Then Exit Property
            _ratio16 = Value
            PropertyHasChanged("Ratio16")
        End Set
    End Property
    Public Property Ratio17() As Integer
        Get
            Return _ratio17
        End Get
        Set(ByVal Value As Integer)
            If Ratio17 = Value Then Exit Property
            _ratio17 = Value
            PropertyHasChanged("Ratio17")
        End Set
    End Property
    Public Property Ratio18() As Integer
        Get
            Return _ratio18
        End Get
        Set(ByVal Value As Integer)
            If Ratio18 = Value Then Exit Property
            _ratio18 = Value
            PropertyHasChanged("Ratio18")
        End Set
    End Property
    Public Property Ratio19() As Integer
        Get
            Return _ratio19
        End Get
        Set(ByVal Value As Integer)
            If Ratio19 = Value Then Exit Property
            _ratio19 = Value
            PropertyHasChanged("Ratio19")
        End Set
    End Property
    Public Property Ratio20() As Integer
        Get
            Return _ratio20
        End Get
        Set(ByVal Value As Integer)
            If Ratio20 = Value Then Exit Property
            _ratio20 = Value
            PropertyHasChanged("Ratio20")
        End Set
    End Property
    Public Property Ratio21() As Integer
        Get
            Return _ratio21
        End Get
        Set(ByVal Value As Integer)
            If Ratio21 = Value Then Exit Property
            _ratio21 = Value
            PropertyHasChanged("Ratio21")
        End Set
    End Property
    Public Property Ratio22() As Integer
        Get
            Return _ratio22
        End Get
        Set(ByVal Value As Integer)
            If Ratio22 = Value Then Exit Property
            _ratio22 = Value
            PropertyHasChanged("Ratio22")
        End Set
    End Property
    Public Property Ratio23() As Integer
        Get
            Return _ratio23
        End Get
        Set(ByVal Value As Integer)
            If Ratio23 = Value Then Exit Property
            _ratio23 = Value
            PropertyHasChanged("Ratio23")
        End Set
    End Property
    Public Property Ratio24() As Integer
        Get
            Return _ratio24
        End Get
        Set(ByVal Value As Integer)
            If Ratio24 = Value Then Exit Property
            _ratio24 = Value
            PropertyHasChanged("Ratio24")
        End Set
    End Property
    Public Property Ratio25() As Integer
        Get
            Return _ratio25
        End Get
        Set(ByVal Value As Integer)
            If Ratio25 = Value Then Exit Property
            _ratio25 = Value
            PropertyHasChanged("Ratio25")
        End Set
    End Property
    Public Property Ratio26() As Integer
        Get
            Return _ratio26
        End Get
        Set(ByVal Value As Integer)
            If Ratio26 = Value Then Exit Property
            _ratio26 = Value
            PropertyHasChanged("Ratio26")
        End Set
    End Property
    Public Property Ratio27() As Integer
        Get
            Return _ratio27
        End Get
        Set(ByVal Value As Integer)
            If Ratio27 = Value Then Exit Property
            _ratio27 = Value
            PropertyHasChanged("Ratio27")
        End Set
    End Property
    Public Property Ratio28() As Integer
        Get
            Return _ratio28
        End Get
        Set(ByVal Value As Integer)
            If Ratio28 = Value Then Exit Property
            _ratio28 = Value
            PropertyHasChanged("Ratio28")
        End Set
    End Property
    Public Property Ratio29() As Integer
        Get
            Return _ratio29
        End Get
        Set(ByVal Value As Integer)
            If Ratio29 = Value Then Exit Property
            _ratio29 = Value
            PropertyHasChanged("Ratio29")
        End Set
    End Property
    Public Property Ratio30() As Integer
        Get
            Return _ratio30
        End Get
        Set(ByVal Value As Integer)
            If Ratio30 = Value Then Exit Property
            _ratio30 = Value
            PropertyHasChanged("Ratio30")
        End Set
    End Property
    Public Property Ratio31() As Integer
        Get
            Return _ratio31
        End Get
        Set(ByVal Value As Integer)
            If Ratio31 = Value Then Exit Property
            _ratio31 = Value
            PropertyHasChanged("Ratio31")
        End Set
    End Property
    Public Property Ratio32() As Integer
        Get
            Return _ratio32
        End Get
        Set(ByVal Value As Integer)
            If Ratio32 = Value Then Exit Property
            _ratio32 = Value
            PropertyHasChanged("Ratio32")
        End Set
    End Property
    Public Property Ratio33() As Integer
        Get
            Return _ratio33
        End Get
        Set(ByVal Value As Integer)
            If Ratio33 = Value Then Exit Property
            _ratio33 = Value
            PropertyHasChanged("Ratio33")
        End Set
    End Property
    Public Property Ratio34() As Integer
        Get
            Return _ratio34
        End Get
        Set(ByVal Value As Integer)
            If Ratio34 = Value Then Exit Property
            _ratio34 = Value
            PropertyHasChanged("Ratio34")
        End Set
    End Property
    Public Property Ratio35() As Integer
        Get
            Return _ratio35
        End Get
        Set(ByVal Value As Integer)
            If Ratio35 = Value Then Exit Property
            _ratio35 = Value
            PropertyHasChanged("Ratio35")
        End Set
    End Property
    Public Property Ratio36() As Integer
        Get
            Return _ratio36
        End Get
        Set(ByVal Value As Integer)
            If Ratio36 = Value Then Exit Property
            _ratio36 = Value
            PropertyHasChanged("Ratio36")
        End Set
    End Property
    Public Property Ratio37() As Integer
        Get
            Return _ratio37
        End Get
        Set(ByVal Value As Integer)
            If Ratio37 = Value Then Exit Property
            _ratio37 = Value
            PropertyHasChanged("Ratio37")
        End Set
    End Property
    Public Property Ratio38() As Integer
        Get
            Return _ratio38
        End Get
        Set(ByVal Value As Integer)
            If Ratio38 = Value Then Exit Property
            _ratio38 = Value
            PropertyHasChanged("Ratio38")
        End Set
    End Property
    Public Property Ratio39() As Integer
        Get
            Return _ratio39
        End Get
        Set(ByVal Value As Integer)
            If Ratio39 = Value Then Exit Property
            _ratio39 = Value
            PropertyHasChanged("Ratio39")
        End Set
    End Property
    Public Property Ratio40() As Integer
        Get
            Return _ratio40
        End Get
        Set(ByVal Value As Integer)
            If Ratio40 = Value Then Exit Property
            _ratio40 = Value
            PropertyHasChanged("Ratio40")
        End Set
    End Property
    Public Property Ratio41() As Integer
        Get
            Return _ratio41
        End Get
        Set(ByVal Value As Integer)
            If Ratio41 = Value Then Exit Property
            _ratio41 = Value
            PropertyHasChanged("Ratio41")
        End Set
    End Property
    Public Property Ratio42() As Integer
        Get
            Return _ratio42
        End Get
        Set(ByVal Value As Integer)
            If Ratio42 = Value Then Exit Property
            _ratio42 = Value
            PropertyHasChanged("Ratio42")
        End Set
    End Property
    Public Property Ratio43() As Integer
        Get
            Return _ratio43
        End Get
        Set(ByVal Value As Integer)
            If Ratio43 = Value Then Exit Property
            _ratio43 = Value
            PropertyHasChanged("Ratio43")
        End Set
    End Property
    Public Property Ratio44() As Integer
        Get
            Return _ratio44
        End Get
        Set(ByVal Value As Integer)
            If Ratio44 = Value Then Exit Property
            _ratio44 = Value
            PropertyHasChanged("Ratio44")
        End Set
    End Property
    Public Property Ratio45() As Integer
        Get
            Return _ratio45
        End Get
        Set(ByVal Value As Integer)
            If Ratio45 = Value Then Exit Property
            _ratio45 = Value
            PropertyHasChanged("Ratio45")
        End Set
    End Property
    Public Property Ratio46() As Integer
        Get
            Return _ratio46
        End Get
        Set(ByVal Value As Integer)
            If Ratio46 = Value Then Exit Property
            _ratio46 = Value
            PropertyHasChanged("Ratio46")
        End Set
    End Property
    Public Property Ratio47() As Integer
        Get
            Return _ratio47
        End Get
        Set(ByVal Value As Integer)
            If Ratio47 = Value Then Exit Property
            _ratio47 = Value
            PropertyHasChanged("Ratio47")
        End Set
    End Property
    Public Property Ratio48() As Integer
        Get
            Return _ratio48
        End Get
        Set(ByVal Value As Integer)
            If Ratio48 = Value Then Exit Property
            _ratio48 = Value
            PropertyHasChanged("Ratio48")
        End Set
    End Property
    Public Property Ratio49() As Integer
        Get
            Return _ratio49
        End Get
        Set(ByVal Value As Integer)
            If Ratio49 = Value Then Exit Property
            _ratio49 = Value
            PropertyHasChanged("Ratio49")
        End Set
    End Property
    Public Property Ratio50() As Integer
        Get
            Return _ratio50
        End Get
        Set(ByVal Value As Integer)
            If Ratio50 = Value Then Exit Property
            _ratio50 = Value
            PropertyHasChanged("Ratio50")
        End Set
    End Property
    Public Property Ratio51() As Integer
        Get
            Return _ratio51
        End Get
        Set(ByVal Value As Integer)
            If Ratio51 = Value Then Exit Property
            _ratio51 = Value
            PropertyHasChanged("Ratio51")
        End Set
    End Property
    Public Property Ratio52() As Integer
        Get
            Return _ratio52
        End Get
        Set(ByVal Value As Integer)
            If Ratio52 = Value Then Exit Property
            _ratio52 = Value
            PropertyHasChanged("Ratio52")
        End Set
    End Property
    Public Property Ratio53() As Integer
        Get
            Return _ratio53
        End Get
        Set(ByVal Value As Integer)
            If Ratio53 = Value Then Exit Property
            _ratio53 = Value
            PropertyHasChanged("Ratio53")
        End Set
    End Property
    Public Property Ratio54() As Integer
        Get
            Return _ratio54
        End Get
        Set(ByVal Value As Integer)
            If Ratio54 = Value Then Exit Property
            _ratio54 = Value
            PropertyHasChanged("Ratio54")
        End Set
    End Property
    Public Property Ratio55() As Integer
        Get
            Return _ratio55
        End Get
        Set(ByVal Value As Integer)
            If Ratio55 = Value Then Exit Property
            _ratio55 = Value
            PropertyHasChanged("Ratio55")
        End Set
    End Property
    Public Property Ratio56() As Integer
        Get
            Return _ratio56
        End Get
        Set(ByVal Value As Integer)
            If Ratio56 = Value Then Exit Property
            _ratio56 = Value
            PropertyHasChanged("Ratio56")
        End Set
    End Property
    Public Property Ratio57() As Integer
        Get
            Return _ratio57
        End Get
        Set(ByVal Value As Integer)
            If Ratio57 = Value Then Exit Property
            _ratio57 = Value
            PropertyHasChanged("Ratio57")
        End Set
    End Property
    Public Property Ratio58() As Integer
        Get
            Return _ratio58
        End Get
        Set(ByVal Value As Integer)
            If Ratio58 = Value Then Exit Property
            _ratio58 = Value
            PropertyHasChanged("Ratio58")
        End Set
    End Property
    Public Property Ratio59() As Integer
        Get
            Return _ratio59
        End Get
        Set(ByVal Value As Integer)
            If Ratio59 = Value Then Exit Property
            _ratio59 = Value
            PropertyHasChanged("Ratio59")
        End Set
    End Property
    ''' <summary>
    ''' Last ratio. AddInsertParameters writes it into the final five characters of the record,
    ''' positions 325 to 329.
    ''' </summary>
    Public Property Ratio60() As Integer
        Get
            Return _ratio60
        End Get
        Set(ByVal Value As Integer)
            If Ratio60 = Value Then Exit Property
            _ratio60 = Value
            PropertyHasChanged("Ratio60")
        End Set
    End Property
    ''' <summary>
    ''' Marks RatioCode as the key for data-bound designers (primary key, not identity). It is
    ''' read-only, so a caller gets a different code only through CloneSR, which yields a new
    ''' object.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property RatioCode() As String
        Get
            Return _ratioCode
        End Get
    End Property

    Public Property RatioName() As String


        Get
            Return _ratioName
        End Get


        Set(ByVal Value As String)

            ' Null becomes empty, so _ratioName never holds Nothing; both the Equals call below
            ' and PadRight in AddInsertParameters are made on this field.
            If Value Is Nothing Then
                Value = String.Empty
            End If

            ' String.Equals here is ordinal and case-sensitive, so changing only the letter case
            ' still counts as a change and marks the object dirty.
            If Not _ratioName.Equals(Value) Then

                _ratioName = Value
                PropertyHasChanged("RatioName")
            End If

        End Set
    End Property

    ''' <summary>
    ''' A value set here lasts only until the next insert or update, because AddInsertParameters
    ''' overwrites _ratioData with the text it builds from the name and ratios.
    ''' </summary>
    Public Property RatioData() As String


        Get
            Return _ratioData
        End Get


        Set(ByVal Value As String)

            ' Same null-to-empty rule as RatioName, so _ratioData.Equals below never runs on
            ' Nothing.
            If Value Is Nothing Then
                Value = String.Empty
            End If

            If Not _ratioData.Equals(Value) Then

                _ratioData = Value
                PropertyHasChanged("RatioData")
            End If

        End Set
    End Property
    ''' <summary>
    ''' CSLA uses this value as the object's id, so two instances with the same code share that id.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _ratioCode
    End Function
#End Region

#Region " Validation Rules "
    ''' <summary>
    ''' Registers 61 rules: one length limit on RatioCode and one digits-only pattern per ratio.
    ''' Each pattern is matched against the integer's text form, so 0 passes while a negative number
    ''' such as -5 fails on its minus sign.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' A code longer than three characters, such as "ABCD", breaks this rule and makes
        ' IsSavable false, so Save refuses it.
        ValidationRules.AddRule( _
                AddressOf CommonRules.StringMaxLength, New CommonRules.MaxLengthRuleArgs("RatioCode", 3))

        ' Each ratio rule guards the five-digit layout from one side. A negative value prints a
        ' minus sign, which this pattern rejects and which AppendFormat would also count as an
        ' extra character in the record.
        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio1", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio2", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio3", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio4", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio5", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio6", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio7", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio8", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio9", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio10", "^[0-9]*$"))
        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio11", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio12", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio13", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio14", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio15", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio16", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio17", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio18", "^[0-9]*$"))
        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio19", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio20", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio21", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio22", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio23", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio24", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio25", "^[0-9]*$"))
        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio26", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio27", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio28", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio29", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio30", "^[0-9]*$"))

        ' Rules are keyed by the property name as text, so renaming a RatioN property needs the
        ' matching string changed here too.
        ValidationRules.AddRule( _
           AddressOf CommonRules.RegExMatch, _
               New CommonRules.RegExRuleArgs("Ratio31", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio32", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio33", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio34", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio35", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio36", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio37", "^[0-9]*$"))
        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio38", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio39", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio40", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio41", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio42", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio43", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio44", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio45", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio46", "^[0-9]*$"))
        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio47", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio48", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio49", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio50", "^[0-9]*$"))

        ValidationRules.AddRule( _
           AddressOf CommonRules.RegExMatch, _
               New CommonRules.RegExRuleArgs("Ratio51", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio52", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio53", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio54", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio55", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio56", "^[0-9]*$"))

        ValidationRules.AddRule( _
        AddressOf CommonRules.RegExMatch, _
            New CommonRules.RegExRuleArgs("Ratio57", "^[0-9]*$"))
        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio58", "^[0-9]*$"))

        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio59", "^[0-9]*$"))

        ' Last of the sixty pattern rules. No rule caps the upper bound, so a value above 99999
        ' passes here and is stopped only by the length check in AddInsertParameters.
        ValidationRules.AddRule( _
            AddressOf CommonRules.RegExMatch, _
                New CommonRules.RegExRuleArgs("Ratio60", "^[0-9]*$"))
    End Sub

    ''' <summary>
    ''' CSLA calls this to register rules. The shared list is added first, then the base class may
    ''' add its own.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so objects come only from the factories, the data portal or cloning. Each
    ''' construction reads the current context code into _DTB.
    ''' </summary>
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub
    '   Csla support method
    Public Shared Function BlankSR() As Object
        ' Builds an object without going through the data portal. No code is set and no rules are
        ' checked until a later call runs them.
        Return New SR
    End Function

    ''' <summary>
    ''' Because DataPortal_Create is RunLocal, this creates the object in the calling process
    ''' without a database call. The code is stored and checked by the rules, but is not looked up
    ''' among existing records.
    ''' </summary>
    Public Shared Function NewSR(ByVal ratioCode As String) As SR
        Return DataPortal.Create(Of SR)(New Criteria(ratioCode))
    End Function
    ''' <summary>
    ''' Same as NewSR, with the id taken as the ratio code.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As SR
        Return NewSR(ID)
    End Function

    ''' <summary>
    ''' Goes through the data portal to DataPortal_Fetch, which runs the select procedure for this
    ''' code under the context code held in _DTB.
    ''' </summary>
    Public Shared Function GetSR(ByVal ratioCode As String) As SR

        Return DataPortal.Fetch(Of SR)(New Criteria(ratioCode))

    End Function

    ''' <summary>
    ''' Same as GetSR, with the id as the code; getBO1 calls this.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As SR
        Return GetSR(ID)
    End Function

    ''' <summary>
    ''' Deletes by code without loading the object first. The data portal runs DataPortal_Delete on
    ''' a fresh instance, whose constructor supplies _DTB.
    ''' </summary>
    Public Shared Sub DeleteSR(ByVal ratioCode As String)
        DataPortal.Delete(New Criteria(ratioCode))
    End Sub

    ''' <summary>
    ''' Two checks run before any database work: an unchanged object throws NOTDIRTY, and one with
    ''' broken rules throws INVALID, formatted with the SR resource text. Otherwise the list cache
    ''' is cleared and the base Save runs, which sends a new object to DataPortal_Insert and an
    ''' existing one to DataPortal_Update or DataPortal_DeleteSelf.
    ''' </summary>
    Public Overrides Function Save() As SR
        If Not IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        ' IsSavable is false whenever any rule is broken, for example a four-character code or a
        ' negative ratio.
        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(STR_SR)))
        End If

        ' Cleared before the base save, so a list fetched afterwards is not served from the copy
        ' cached before this change.
        SRInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' The copy takes the given code and keeps all sixty ratios.
    ''' </summary>
    Public Function CloneSR(ByVal ratioCode As String) As SR

        ' Clone gives a deep copy by serialization, so the copy shares no state with this object;
        ' it keeps the same _DTB and ratios as values.
        Dim cmdCopy As SR = Me.Clone
        ' Writes the field directly, since RatioCode has no setter.
        cmdCopy._ratioCode = ratioCode
        ' MarkNew makes a later Save insert rather than update, and leaves the copy dirty so
        ' Save's NOTDIRTY check passes.
        cmdCopy.MarkNew()
        ' Rechecked because the new code may break the three-character rule even when the source
        ' object was valid.
        cmdCopy.ValidationRules.CheckRules()
        Return cmdCopy
    End Function

#Region " Data Access "

    ''' <summary>
    ''' RunLocal keeps creation in the calling process, so no server round trip is made just to set
    ''' a code.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

        _ratioCode = criteria.RatioCode

        ' Checked at once, so a new object whose code is too long reports a broken rule before any
        ' other property is set.
        ValidationRules.CheckRules()

    End Sub


    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        ' The connection is disposed when the Using blocks end, even if ExecuteFetch throws.
        Using ctx As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlConnection = ctx.Connection
                ExecuteFetch(cn, criteria)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs the select procedure with the context code and the ratio code, and loads the first row
    ''' into the fields. It then reruns all rules so the loaded values are judged as they stand.
    ''' </summary>
    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)

        Using cm As SqlCommand = cn.CreateSQLCommand


            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_SR_Select"
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@RATIO_CODE", criteria.RatioCode)

            ' SafeDataReader returns an empty string in place of a database null for GetString. A
            ' null RATIO_DATA therefore reaches FetchObject as empty text, and every ratio stays
            ' at zero.
            Using dr As New SafeDataReader(cm.ExecuteReader())
                FetchObject(dr)
            End Using
            ' Runs after the reader is closed, against the values just loaded. Loaded data is not
            ' rejected here, but any broken rule blocks a later Save.
            ValidationRules.CheckRules()
        End Using

    End Sub

    ''' <summary>
    ''' Reads the first row. Code and name are trimmed; RATIO_DATA is kept exactly as stored,
    ''' because the ratio offsets below count from its first character.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        dr.Read()
        _ratioCode = dr.GetString("RATIO_CODE").Trim
        _ratioName = dr.GetString("RATIO_NAME").Trim
        _ratioData = dr.GetString("RATIO_DATA")
        ' Ratio n is taken as five characters from offset 5 × (n − 1) and converted to Integer.
        ' For example, text "00042" at offset 0 gives Ratio1 = 42, and Ratio60 reads offsets 295
        ' to 299. Filling all sixty needs at least 300 characters.
        Try
            _ratio1 = _ratioData.Substring(0, 5)
            _ratio2 = _ratioData.Substring(5, 5)
            _ratio3 = _ratioData.Substring(10, 5)
            _ratio4 = _ratioData.Substring(15, 5)
            _ratio5 = _ratioData.Substring(20, 5)
            _ratio6 = _ratioData.Substring(25, 5)
            _ratio7 = _ratioData.Substring(30, 5)
            _ratio8 = _ratioData.Substring(35, 5)
            _ratio9 = _ratioData.Substring(40, 5)
            _ratio10 = _ratioData.Substring(45, 5)
            _ratio11 = _ratioData.Substring(50, 5)
            _ratio12 = _ratioData.Substring(55, 5)
            _ratio13 = _ratioData.Substring(60, 5)
            _ratio14 = _ratioData.Substring(65, 5)
            _ratio15 = _ratioData.Substring(70, 5)
            _ratio16 = _ratioData.Substring(75, 5)
            _ratio17 = _ratioData.Substring(80, 5)
            _ratio18 = _ratioData.Substring(85, 5)
            _ratio19 = _ratioData.Substring(90, 5)
            _ratio20 = _ratioData.Substring(95, 5)
            ' If the text ends early, Substring throws at the first slice past the end. With 100
            ' characters, ratios 1 to 20 are filled, this line throws, and ratios 21 to 60 stay at
            ' zero.
            _ratio21 = _ratioData.Substring(100, 5)
            _ratio22 = _ratioData.Substring(105, 5)
            _ratio23 = _ratioData.Substring(110, 5)
            _ratio24 = _ratioData.Substring(115, 5)
            _ratio25 = _ratioData.Substring(120, 5)
            _ratio26 = _ratioData.Substring(125, 5)
            _ratio27 = _ratioData.Substring(130, 5)
            _ratio28 = _ratioData.Substring(135, 5)
            _ratio29 = _ratioData.Substring(140, 5)
            _ratio30 = _ratioData.Substring(145, 5)
            _ratio31 = _ratioData.Substring(150, 5)
            _ratio32 = _ratioData.Substring(155, 5)
            _ratio33 = _ratioData.Substring(160, 5)
            _ratio34 = _ratioData.Substring(165, 5)
            _ratio35 = _ratioData.Substring(170, 5)
            _ratio36 = _ratioData.Substring(175, 5)
            _ratio37 = _ratioData.Substring(180, 5)
            _ratio38 = _ratioData.Substring(185, 5)
            _ratio39 = _ratioData.Substring(190, 5)
            _ratio40 = _ratioData.Substring(195, 5)
            _ratio41 = _ratioData.Substring(200, 5)
            _ratio42 = _ratioData.Substring(205, 5)
            _ratio43 = _ratioData.Substring(210, 5)
            _ratio44 = _ratioData.Substring(215, 5)
            _ratio45 = _ratioData.Substring(220, 5)
            _ratio46 = _ratioData.Substring(225, 5)
            _ratio47 = _ratioData.Substring(230, 5)
            _ratio48 = _ratioData.Substring(235, 5)
            _ratio49 = _ratioData.Substring(240, 5)
            _ratio50 = _ratioData.Substring(245, 5)
            _ratio51 = _ratioData.Substring(250, 5)
            _ratio52 = _ratioData.Substring(255, 5)
            _ratio53 = _ratioData.Substring(260, 5)
            _ratio54 = _ratioData.Substring(265, 5)
            _ratio55 = _ratioData.Substring(270, 5)
            _ratio56 = _ratioData.Substring(275, 5)
            _ratio57 = _ratioData.Substring(280, 5)
            _ratio58 = _ratioData.Substring(285, 5)
            _ratio59 = _ratioData.Substring(290, 5)
            ' The last slice ends at character 299; any characters after that are not read here.
            _ratio60 = _ratioData.Substring(295, 5)
        Catch ex As Exception
            ' Any failure, whether short text or a slice that is not a number, is logged and
            ' swallowed. The fetch still returns an object with the code, the name and the ratios
            ' read so far.
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reached from Save for a new object; opens a connection and hands it to ExecuteInsert.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using ctx As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlConnection = ctx.Connection
                ExecuteInsert(cn)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Calls the same InsertUpdate procedure with the same parameters as ExecuteUpdate, so the
    ''' insert and update paths send identical data.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlConnection)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure

            cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"

            AddInsertParameters(cm)

            ' AddInsertParameters can throw ValidationException for a bad record; in that case
            ' this call is never reached and nothing is written.
            cm.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Fills the parameters for insert and update alike: the context code, the SPR table constant,
    ''' an empty lookup, today's date, the trimmed code as key, and then the 330-character data
    ''' record. It also stores the built record back into _ratioData, so RatioData matches what was
    ''' sent.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)

        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@SUN_TB", STR_SPR)
        ' Empty for this record type on both the insert and the update path.
        cm.Parameters.AddWithValue("@LOOKUP", String.Empty)
        ' Stamped with the current date on every insert or update, not with any date held by the
        ' object.
        cm.Parameters.AddWithValue("@UPDATED", _
                                   New Helper.SmartDate(Today).DBValue)
        ' Trimmed, so surrounding spaces in the code do not become part of the key.
        cm.Parameters.AddWithValue("@KEY_FIELDS", _ratioCode.Trim)


        ' A 30-character name plus 60 ratios of five digits each makes 330 characters. The 335 is
        ' only the starting capacity and does not limit the length.
        Dim sb As New StringBuilder(335)
        ' PadRight only pads and never cuts. A name longer than 30 characters would lengthen the
        ' record and move every ratio after it, so such a record is refused below.
        sb.Append(_ratioName.PadRight(30))
        ' "00000" zero-fills to five digits, so 42 becomes "00042". A value above 99999 prints
        ' more than five digits and would push the following fields out of position, so the
        ' record is refused below.
        sb.AppendFormat("{0:00000}", _ratio1)
        sb.AppendFormat("{0:00000}", _ratio2)
        sb.AppendFormat("{0:00000}", _ratio3)
        sb.AppendFormat("{0:00000}", _ratio4)
        sb.AppendFormat("{0:00000}", _ratio5)
        sb.AppendFormat("{0:00000}", _ratio6)
        sb.AppendFormat("{0:00000}", _ratio7)
        sb.AppendFormat("{0:00000}", _ratio8)
        sb.AppendFormat("{0:00000}", _ratio9)
        sb.AppendFormat("{0:00000}", _ratio10)
        sb.AppendFormat("{0:00000}", _ratio11)
        sb.AppendFormat("{0:00000}", _ratio12)
        sb.AppendFormat("{0:00000}", _ratio13)
        sb.AppendFormat("{0:00000}", _ratio14)
        sb.AppendFormat("{0:00000}", _ratio15)
        sb.AppendFormat("{0:00000}", _ratio16)
        sb.AppendFormat("{0:00000}", _ratio17)
        sb.AppendFormat("{0:00000}", _ratio18)
        sb.AppendFormat("{0:00000}", _ratio19)
        sb.AppendFormat("{0:00000}", _ratio20)
        sb.AppendFormat("{0:00000}", _ratio21)
        sb.AppendFormat("{0:00000}", _ratio22)
        ' Ratio n lands at offset 30 + 5 × (n − 1), so Ratio23 here takes characters 140 to 144.
        sb.AppendFormat("{0:00000}", _ratio23)
        sb.AppendFormat("{0:00000}", _ratio24)
        sb.AppendFormat("{0:00000}", _ratio25)
        sb.AppendFormat("{0:00000}", _ratio26)
        sb.AppendFormat("{0:00000}", _ratio27)
        sb.AppendFormat("{0:00000}", _ratio28)
        sb.AppendFormat("{0:00000}", _ratio29)
        sb.AppendFormat("{0:00000}", _ratio30)
        sb.AppendFormat("{0:00000}", _ratio31)
        sb.AppendFormat("{0:00000}", _ratio32)
        sb.AppendFormat("{0:00000}", _ratio33)
        sb.AppendFormat("{0:00000}", _ratio34)
        sb.AppendFormat("{0:00000}", _ratio35)
        sb.AppendFormat("{0:00000}", _ratio36)
        sb.AppendFormat("{0:00000}", _ratio37)
        sb.AppendFormat("{0:00000}", _ratio38)
        sb.AppendFormat("{0:00000}", _ratio39)
        sb.AppendFormat("{0:00000}", _ratio40)
        sb.AppendFormat("{0:00000}", _ratio41)
        sb.AppendFormat("{0:00000}", _ratio42)
        sb.AppendFormat("{0:00000}", _ratio43)
        sb.AppendFormat("{0:00000}", _ratio44)
        sb.AppendFormat("{0:00000}", _ratio45)
        sb.AppendFormat("{0:00000}", _ratio46)
        sb.AppendFormat("{0:00000}", _ratio47)
        sb.AppendFormat("{0:00000}", _ratio48)
        sb.AppendFormat("{0:00000}", _ratio49)
        sb.AppendFormat("{0:00000}", _ratio50)
        sb.AppendFormat("{0:00000}", _ratio51)
        sb.AppendFormat("{0:00000}", _ratio52)
        sb.AppendFormat("{0:00000}", _ratio53)
        sb.AppendFormat("{0:00000}", _ratio54)
        sb.AppendFormat("{0:00000}", _ratio55)
        sb.AppendFormat("{0:00000}", _ratio56)
        sb.AppendFormat("{0:00000}", _ratio57)
        sb.AppendFormat("{0:00000}", _ratio58)
        sb.AppendFormat("{0:00000}", _ratio59)
        ' Ratio60 fills characters 325 to 329, the end of a correct 330-character record.
        sb.AppendFormat("{0:00000}", _ratio60)
        ' One total-length check stands in for per-field checks. A negative ratio such as -5
        ' prints as "-00005", six characters, and is caught here as well. The throw happens before
        ' ExecuteNonQuery, so no row is written.
        If sb.Length <> 330 Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(STR_SR)))
        End If
        ' Stored only after the length check passes, so a refused record leaves _ratioData as it
        ' was.
        _ratioData = sb.ToString()
        cm.Parameters.AddWithValue("@SUN_DATA", _ratioData)
    End Sub

    ''' <summary>
    ''' Writes only when dirty. Save already refuses a clean object, so on the path through Save
    ''' this test passes.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()

        Using ctx As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlConnection = ctx.Connection
                If MyBase.IsDirty Then ExecuteUpdate(cn)
            End Using
        End Using
    End Sub


    Private Sub ExecuteUpdate(ByVal cn As SqlConnection)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure

            cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()

        End Using
    End Sub

    ''' <summary>
    ''' Reuses DataPortal_Delete with this object's own code, so deleting a loaded object and
    ''' calling DeleteSR run the same command.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_ratioCode))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        ' Opens its own connection and disposes it when the Using blocks end.
        Using ctx As ConnectionManager = ConnectionManager.GetManager
            Using cn As SqlConnection = ctx.Connection
                ExecuteDelete(cn, criteria)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Calls the delete procedure with the context code and the ratio code. Unlike insert and
    ''' update, no table constant or key field is sent.
    ''' </summary>
    Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)

        Using cm As SqlCommand = cn.CreateSQLCommand

            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_SR_Delete"

            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@RATIO_CODE", criteria.RatioCode)

            cm.ExecuteNonQuery()


        End Using
    End Sub


    ''' <summary>
    ''' Answers from SRInfoList rather than by a direct database call. The code is trimmed first, so
    ''' " AB " is looked up as "AB"; a code of Nothing throws at Trim.
    ''' </summary>
    Public Shared Function Exists(ByVal ratioCode As String) As Boolean
        Dim riCode As String = ratioCode.Trim
        ' Passed to ContainsCode as its second argument; the result here depends only on the
        ' Boolean that call returns.
        Dim criteria As SRInfo = Nothing
        Return SRInfoList.ContainsCode(riCode, criteria)
    End Function

    ''' <summary>
    ''' Nested in SR, so the CSLA data portal can find the business type from the criteria's
    ''' declaring type. It is Serializable so it can cross the portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        ''' <summary>
        ''' Kept exactly as the caller passed it; no trimming is done here.
        ''' </summary>
        Public RatioCode As String
        Public Sub New(ByVal ratioCode As String)
            Me.RatioCode = ratioCode
        End Sub
    End Class

#End Region

#End Region

#Region "IGenPartObject Members"

    Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return Me
    End Function

    ''' <summary>
    ''' Public route to GetBO used by the interface member below. It fetches a separate object and
    ''' leaves this one unchanged.
    ''' </summary>
    Function getBO1(ByVal id As String) As Object

        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Private interface implementation, so callers reach it only through an IGenPartObject
    ''' reference.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Returns the standard reference command list from Helper.Action, not a list built for this
    ''' class.
    ''' </summary>
    Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands
    End Function

    ''' <summary>
    ''' Namespace-qualified type name from reflection, ending in FA.SR.
    ''' </summary>
    Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    ''' <summary>
    ''' Returns "SR", the same constant used as the resource key in the INVALID message.
    ''' </summary>
    Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return STR_SR
    End Function

    ''' <summary>
    ''' Hands back the list from SRInfoList, the same type whose cache Save clears.
    ''' </summary>
    Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return SRInfoList.GetSRInfoList
    End Function

#End Region
End Class
End Namespace
