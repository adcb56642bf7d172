Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Csla.Validation
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports System.Xml.Linq
Imports system.ComponentModel
Imports velvatix.BO.BusinessRules

Namespace HR
<Serializable()> _
Partial Public Class EPR
    Inherits BusinessBase(Of EPR)
    Implements IComparable
    Implements IDocLink
    Implements ILockable
    Implements IGenPartObject

    ''' <summary>
    ''' One lock object is shared by all instances. It serializes journal numbering in
    ''' DataPortal_Insert.
    ''' </summary>
    Private Shared _lockObj As New Object

#Region " Business Properties and Methods "

    '
    Private _SITE As String
    ''' <summary>
    ''' Friend so other types in this assembly can set the key. Journal number and line together
    ''' identify a row.
    ''' </summary>
    Friend _jrnalNo As Integer
    ''' <summary>
    ''' Holds one payroll journal line for the current business entity, keyed by journal number and
    ''' line. Each line carries an employee, a period and dates, ten analysis codes, a base salary,
    ''' thirty amounts and five free descriptions. Values come in through the property setters,
    ''' through ImportEPR from XML, or through FetchObject from a reader, and they all leave through
    ''' AddInsertParameters into one InsertUpdate procedure. A standalone save goes through the CSLA
    ''' data portal, where DataPortal_Insert numbers a new journal under a shared lock, while lines
    ''' owned by an EPRList are written by that list through Insert, Update and DeleteSelf on its
    ''' connection. Post and Approve fill the poster fields, and the ILockable members treat a
    ''' non-empty poster as a lock.
    ''' </summary>
    Friend _jrnalLine As Integer
    '
    <DataObjectField(True, False)> _
    Public ReadOnly Property JrnalNo() As Integer
        Get
            ' The key has no public setter. It changes through FetchObject, GetNextJournalNo,
            ' CloneEPR, or other code in this assembly that writes the Friend field directly.
            Return _jrnalNo
        End Get
    End Property

    ''' <summary>
    ''' Marks the line number as part of the primary key for data binding, together with JrnalNo.
    ''' </summary>
    <DataObjectField(True, False)> _
    Public ReadOnly Property JrnalLine() As Integer
        Get
            ' Together with JrnalNo this gives the pair that GetIdValue formats, CompareTo orders
            ' by, and DataPortal_Delete and KeyDuplicated match in SQL.
            Return _jrnalLine
        End Get
    End Property
    '
    Private _period As New SmartPeriod
    '
    Public Property Period() As String
        Get
            ' The period sits in a SmartPeriod and is exposed only as text, so binding and callers
            ' always read and write it as a string. On load, the integer PERIOD column is handed
            ' to the same Text member.
            Return _period.Text
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty throws when the current user may not write the property.
            CanWriteProperty("Period", True)
            ' Nothing and an empty string are treated as the same input from here on, so clearing
            ' the period either way gives one stored state and one comparison result.
            If value Is Nothing Then value = String.Empty
            ' The check goes through SmartPeriod.Equals against the incoming text. When it reports
            ' a match, nothing is assigned and no change is recorded, so rebinding the same value
            ' leaves the object clean.
            If Not _period.Equals(value) Then
                _period.Text = value
                ' PropertyHasChanged runs only on a real change. It marks the object dirty, reruns
                ' this property's rules and notifies bindings.
                PropertyHasChanged("Period")
            End If
        End Set
    End Property
    '
    Private _transDate As New velvatix.Helper.SmartDate
    '
    Public Property TransDate() As String
        Get
            ' The transaction date is stored in a SmartDate and returned as that holder's text,
            ' not as a DateTime.
            Return _transDate.Text
        End Get
        Set(ByVal value As String)
            ' As in every setter here, the permission check comes before normalising or comparing,
            ' so a denied write throws and leaves the field as it was.
            CanWriteProperty("TransDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _transDate.Equals(value) Then
                ' The string goes to SmartDate through Text. The same holder later supplies
                ' DBValue for the TRANS_DATE parameter, so what is saved is whatever SmartDate
                ' made of this text.
                _transDate.Text = value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property
    '
    Private _treference As String
    '
    Public Property Treference() As String
        Get
            ' Empty after loading when the column holds only spaces, because FetchObject applies
            ' TrimEnd to the stored text.
            Return _treference
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Treference", True)
            ' Nothing is stored as an empty string.
            If value Is Nothing Then value = String.Empty
            ' Only a real change is assigned, so an unchanged reference does not mark the object
            ' dirty. This reference is also the value Treference_Exists searches for and the part
            ' after '#' in Get_DOL_Reference.
            If Not _treference.Equals(value) Then
                _treference = value
                PropertyHasChanged("Treference")
            End If
        End Set
    End Property
    '
    Private _descriptn As String
    '
    Public Property Descriptn() As String
        Get
            ' DESCRIPTN is read back with TrimEnd but saved with Trim, so a description typed as "
            ' pay" is stored and later loaded as "pay".
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            If value Is Nothing Then value = String.Empty
            ' Strings are compared with an ordinal String.Equals, so a change in letter case alone
            ' counts as a change and marks the object dirty.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property
    '
    Private _emplCode As String
    '
    Public Property EmplCode() As String
        Get
            ' Several lookups key off this code: the EMPInfoList.ContainsLiveCode rule, the name
            ' fallbacks in FirstName, MidName and LastName, and the filter in myQueryList.
            Return _emplCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EmplCode", True)
            If value Is Nothing Then value = String.Empty
            ' A new code raises the change event, which reruns the EmplCode rules, the required
            ' check from the schema if there is one and then the live-code check at priority 1.
            If Not _emplCode.Equals(value) Then
                _emplCode = value
                PropertyHasChanged("EmplCode")
            End If
        End Set
    End Property
    '
    Private _entryBy As String
    '
    Public Property EntryBy() As String
        Get
            ' EntryBy is written from user input or the table only. Post, Approve and UnApprove
            ' never assign it, even though they raise its change event.
            Return _entryBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EntryBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _entryBy.Equals(value) Then
                _entryBy = value
                ' Post, Approve and UnApprove also raise the change event under this name, so any
                ' rule attached to EntryBy runs after those calls as well as after a direct edit.
                PropertyHasChanged("EntryBy")
            End If
        End Set
    End Property
    '
    Private _entryDate As New velvatix.Helper.SmartDate
    '
    Public ReadOnly Property EntryDate() As String
        Get
            ' EntryDate has no setter and is only loaded from the table.
            Return _entryDate.Text
        End Get
    End Property
    '
    Friend _postedBy As String
    '
    Public ReadOnly Property PostedBy() As String
        Get
            ' PostedBy changes only through Post, Approve, UnApprove and loading.
            Return _postedBy
        End Get

    End Property
    '
    Private _postedDate As New velvatix.Helper.SmartDate
    '
    Public ReadOnly Property PostedDate() As String
        Get
            ' Post, Approve and UnApprove set this to today, CloneEPR clears it, and FetchObject
            ' loads it from the integer POSTED_DATE column.
            Return _postedDate.Text
        End Get
    End Property
    '
    Private _convCode As String
    '
    Public Property ConvCode() As String
        Get
            ' CONV_CODE is loaded with TrimEnd and saved with Trim. ImportEPR reads no attribute
            ' for it, so an imported line keeps whatever value the object already held.
            Return _convCode

        End Get
        Set(ByVal value As String)
            CanWriteProperty("ConvCode", True)
            If value Is Nothing Then value = String.Empty
            ' Like the other string setters, the comparison is made against the already normalised
            ' value, so assigning Nothing to a field that holds an empty string does not mark the
            ' object dirty.
            If Not _convCode.Equals(value) Then
                _convCode = value
                PropertyHasChanged("ConvCode")

            End If
        End Set
    End Property
    '
    Private _analY0 As String
    '
    Public Property AnalY0() As String
        Get
            ' The AnalY fields are loaded from the ANAL_T0 to ANAL_T9 columns and written back to
            ' those same columns, so the property name and the column name differ only in that
            ' letter.
            Return _analY0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY0", True)
            If value Is Nothing Then value = String.Empty
            ' CheckRules reruns the rules of all ten analysis codes by name. A code whose field
            ' name appears in CATMAPInfoList also gets the LKUInfoList live-code rule at priority
            ' 2, added in AddBusinessRules.
            If Not _analY0.Equals(value) Then
                _analY0 = value
                PropertyHasChanged("AnalY0")

            End If
        End Set
    End Property
    '
    Private _analY1 As String
    '
    Public Property AnalY1() As String
        Get
            Return _analY1
        End Get
        Set(ByVal value As String)
            ' Imported values for this field come from AnalT1, and AnalY1 overrides it when
            ' present, as laid out in ImportEPR.
            CanWriteProperty("AnalY1", True)
            If value Is Nothing Then value = String.Empty
            If Not _analY1.Equals(value) Then
                _analY1 = value
                PropertyHasChanged("AnalY1")

            End If
        End Set
    End Property
    '
    Private _analY2 As String
    '
    Public Property AnalY2() As String
        Get
            Return _analY2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY2", True)
            If value Is Nothing Then value = String.Empty
            If Not _analY2.Equals(value) Then
                _analY2 = value
                PropertyHasChanged("AnalY2")

            End If
        End Set
    End Property
    '
    Private _analY3 As String
    '
    Public Property AnalY3() As String
        Get
            Return _analY3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY3", True)
            If value Is Nothing Then value = String.Empty
            If Not _analY3.Equals(value) Then
                _analY3 = value
                PropertyHasChanged("AnalY3")

            End If
        End Set
    End Property
    '
    Private _analY4 As String
    '
    Public Property AnalY4() As String
        Get
            Return _analY4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY4", True)
            If value Is Nothing Then value = String.Empty
            If Not _analY4.Equals(value) Then
                ' The setter trims nothing, so spaces typed here are kept in memory and in rule
                ' checks, and are removed only when AddInsertParameters trims the value for
                ' saving.
                _analY4 = value
                PropertyHasChanged("AnalY4")

            End If
        End Set
    End Property
    '
    Private _analY5 As String
    '
    Public Property AnalY5() As String
        Get
            Return _analY5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY5", True)
            If value Is Nothing Then value = String.Empty
            If Not _analY5.Equals(value) Then
                _analY5 = value
                PropertyHasChanged("AnalY5")

            End If
        End Set
    End Property
    '
    Private _analY6 As String
    '
    Public Property AnalY6() As String
        Get
            Return _analY6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY6", True)
            If value Is Nothing Then value = String.Empty
            If Not _analY6.Equals(value) Then
                _analY6 = value
                PropertyHasChanged("AnalY6")

            End If
        End Set
    End Property
    '
    Private _analY7 As String
    '
    Public Property AnalY7() As String
        Get
            Return _analY7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY7", True)
            If value Is Nothing Then value = String.Empty
            ' A change reruns only AnalY7's own rules, but CheckRules, which ImportEPR calls,
            ' reruns all ten analysis fields together.
            If Not _analY7.Equals(value) Then
                _analY7 = value
                PropertyHasChanged("AnalY7")

            End If
        End Set
    End Property
    '
    Private _analY8 As String
    '
    Public Property AnalY8() As String
        Get
            Return _analY8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY8", True)
            If value Is Nothing Then value = String.Empty
            If Not _analY8.Equals(value) Then
                _analY8 = value
                PropertyHasChanged("AnalY8")

            End If
        End Set
    End Property
    '
    Private _analY9 As String
    '
    Public Property AnalY9() As String
        Get
            Return _analY9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalY9", True)
            ' This is the last of the ten analysis codes. FetchObject, ImportEPR and
            ' AddInsertParameters each handle all ten, so adding an eleventh would mean changing
            ' all three places.
            If value Is Nothing Then value = String.Empty
            If Not _analY9.Equals(value) Then
                _analY9 = value
                PropertyHasChanged("AnalY9")

            End If
        End Set
    End Property
    '
    Private _extDate1 As New velvatix.Helper.SmartDate
    '
    Public Property ExtDate1() As String
        Get
            ' The five extension dates follow the TransDate pattern: text in through SmartDate, an
            ' integer column on load, and DBValue out on save.
            Return _extDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate1.Equals(value) Then
                ' Assigning Text lets SmartDate interpret the string. The getter then returns
                ' SmartDate's own text rather than the exact string that was assigned.
                _extDate1.Text = value
                PropertyHasChanged("ExtDate1")

            End If
        End Set
    End Property
    '
    Private _extDate2 As New velvatix.Helper.SmartDate
    '
    Public Property ExtDate2() As String
        Get
            ' ImportEPR fills the extension dates from attributes of the same name, and an absent
            ' attribute becomes an empty string before it reaches SmartDate.
            Return _extDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate2.Equals(value) Then
                _extDate2.Text = value
                PropertyHasChanged("ExtDate2")

            End If
        End Set
    End Property
    '
    Private _extDate3 As New velvatix.Helper.SmartDate
    '
    Public Property ExtDate3() As String
        Get
            Return _extDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate3.Equals(value) Then
                _extDate3.Text = value
                PropertyHasChanged("ExtDate3")

            End If
        End Set
    End Property
    '
    Private _extDate4 As New velvatix.Helper.SmartDate
    '
    Public Property ExtDate4() As String
        Get
            Return _extDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDate4.Equals(value) Then
                ' The comparison runs through SmartDate.Equals, so whether two spellings of the
                ' same date count as a change depends on that type.
                _extDate4.Text = value
                PropertyHasChanged("ExtDate4")

            End If
        End Set
    End Property
    '
    Private _extDate5 As New velvatix.Helper.SmartDate
    '
    Public Property ExtDate5() As String
        Get
            Return _extDate5.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDate5", True)
            If value Is Nothing Then value = String.Empty
            ' EXT_DATE5 is the last extension date column. FetchObject reads it as Int32, so the
            ' table stores these dates as integers.
            If Not _extDate5.Equals(value) Then
                _extDate5.Text = value
                PropertyHasChanged("ExtDate5")

            End If
        End Set
    End Property
    '

    Private _baseSalary As New SmartFloat
    '
    Public Property BaseSalary() As String
        Get
            ' SignedText is the text form for display and binding. SBaseSalary gives the decimal
            ' for calculations.
            Return _baseSalary.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("BaseSalary", True)
            If value Is Nothing Then value = String.Empty
            ' Assigning Text hands parsing to SmartFloat. The amount is then read back through
            ' SignedText for binding, Float for SBaseSalary and IsZero, and DBValue for the
            ' BASE_SALARY parameter.
            If Not _baseSalary.Equals(value) Then
                _baseSalary.Text = value
                PropertyHasChanged("BaseSalary")

            End If
        End Set
    End Property
    ''' <summary>
    ''' The decimal view has no setter. Amounts change only through the text property or through the
    ''' loaders.
    ''' </summary>
    Public ReadOnly Property SBaseSalary() As Decimal
        Get
            ' Float is also the value IsZero compares to 0, so this accessor and IsZero always see
            ' the same number.
            Return _baseSalary.Float
        End Get
    End Property
    '
    Private _value01 As New SmartFloat
    '
    Public Property Value01() As String
        Get
            ' Value01 to Value30 share one pattern: a SmartFloat holds the amount, a string
            ' property serves binding, and an S accessor returns the decimal. Each one maps to the
            ' VALUE column of the same number.
            Return _value01.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value01", True)
            If value Is Nothing Then value = String.Empty
            If Not _value01.Equals(value) Then
                ' Only the text is stored. The decimal used by SValue01 and IsZero is whatever
                ' SmartFloat parses from it.
                _value01.Text = value
                PropertyHasChanged("Value01")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue01() As Decimal
        Get
            ' This has no setter, so calculation code reads amounts here but must write them back
            ' through the text property.
            Return _value01.Float
        End Get
    End Property
    '
    Private _value02 As New SmartFloat
    '
    Public Property Value02() As String
        Get
            Return _value02.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value02", True)
            If value Is Nothing Then value = String.Empty
            If Not _value02.Equals(value) Then
                ' Like BaseSalary, a missing Value02 attribute in ImportEPR becomes 0 instead of
                ' an empty string.
                _value02.Text = value
                PropertyHasChanged("Value02")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue02() As Decimal
        Get
            Return _value02.Float
        End Get
    End Property
    '
    Private _value03 As New SmartFloat
    '
    Public Property Value03() As String
        Get
            Return _value03.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value03", True)
            If value Is Nothing Then value = String.Empty
            If Not _value03.Equals(value) Then
                _value03.Text = value
                PropertyHasChanged("Value03")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue03() As Decimal
        Get
            Return _value03.Float
        End Get
    End Property
    '
    Private _value04 As New SmartFloat
    '
    Public Property Value04() As String
        Get
            Return _value04.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value04", True)
            If value Is Nothing Then value = String.Empty
            If Not _value04.Equals(value) Then
                _value04.Text = value
                PropertyHasChanged("Value04")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue04() As Decimal
        Get
            Return _value04.Float
        End Get
    End Property
    '
    Private _value05 As New SmartFloat
    '
    Public Property Value05() As String
        Get
            Return _value05.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value05", True)
            If value Is Nothing Then value = String.Empty
            If Not _value05.Equals(value) Then
                ' VALUE05 is loaded with GetDecimal and saved through DBValue, so the table column
                ' holds a decimal while this property exchanges text.
                _value05.Text = value
                PropertyHasChanged("Value05")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue05() As Decimal
        Get
            Return _value05.Float
        End Get
    End Property
    '
    Private _value06 As New SmartFloat
    '
    Public Property Value06() As String
        Get
            Return _value06.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value06", True)
            If value Is Nothing Then value = String.Empty
            If Not _value06.Equals(value) Then
                _value06.Text = value
                PropertyHasChanged("Value06")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue06() As Decimal
        Get
            Return _value06.Float
        End Get
    End Property
    '
    Private _value07 As New SmartFloat
    '
    Public Property Value07() As String
        Get
            Return _value07.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value07", True)
            If value Is Nothing Then value = String.Empty
            If Not _value07.Equals(value) Then
                _value07.Text = value
                PropertyHasChanged("Value07")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue07() As Decimal
        Get
            Return _value07.Float
        End Get
    End Property
    '
    Private _value08 As New SmartFloat
    '
    Public Property Value08() As String
        Get
            Return _value08.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value08", True)
            If value Is Nothing Then value = String.Empty
            If Not _value08.Equals(value) Then
                _value08.Text = value
                PropertyHasChanged("Value08")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue08() As Decimal
        Get
            Return _value08.Float
        End Get
    End Property
    '
    Private _value09 As New SmartFloat
    '
    Public Property Value09() As String
        Get
            Return _value09.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value09", True)
            If value Is Nothing Then value = String.Empty
            If Not _value09.Equals(value) Then
                ' Changing any amount reruns only that amount's own rules. Amounts are not among
                ' the fields that CheckRules re-checks.
                _value09.Text = value
                PropertyHasChanged("Value09")

            End If
        End Set
    End Property
    Public ReadOnly Property SValue09() As Decimal
        Get
            Return _value09.Float
        End Get
    End Property
    '
    Private _value10 As New SmartFloat
    '
    Public Property Value10() As String
        Get
            ' From Value10 onwards, the decimal accessors sit together after Value30 instead of
            ' next to each property.
            Return _value10.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value10", True)
            If value Is Nothing Then value = String.Empty
            ' Writing any of the thirty amounts marks the line dirty, so Insert and Update will
            ' write it even if only this amount changed.
            If Not _value10.Equals(value) Then
                _value10.Text = value
                PropertyHasChanged("Value10")

            End If
        End Set
    End Property
    '
    Private _value11 As New SmartFloat
    '
    Public Property Value11() As String
        Get
            Return _value11.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value11", True)
            If value Is Nothing Then value = String.Empty
            If Not _value11.Equals(value) Then
                _value11.Text = value
                PropertyHasChanged("Value11")

            End If
        End Set
    End Property
    '
    Private _value12 As New SmartFloat
    '
    Public Property Value12() As String
        Get
            Return _value12.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value12", True)
            If value Is Nothing Then value = String.Empty
            If Not _value12.Equals(value) Then
                _value12.Text = value
                PropertyHasChanged("Value12")

            End If
        End Set
    End Property
    '
    Private _value13 As New SmartFloat
    '
    Public Property Value13() As String
        Get
            Return _value13.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value13", True)
            If value Is Nothing Then value = String.Empty
            If Not _value13.Equals(value) Then
                _value13.Text = value
                PropertyHasChanged("Value13")

            End If
        End Set
    End Property
    '
    Private _value14 As New SmartFloat
    '
    Public Property Value14() As String
        Get
            Return _value14.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value14", True)
            If value Is Nothing Then value = String.Empty
            If Not _value14.Equals(value) Then
                _value14.Text = value
                PropertyHasChanged("Value14")

            End If
        End Set
    End Property
    '
    Private _value15 As New SmartFloat
    '
    Public Property Value15() As String
        Get
            Return _value15.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value15", True)
            If value Is Nothing Then value = String.Empty
            If Not _value15.Equals(value) Then
                _value15.Text = value
                PropertyHasChanged("Value15")

            End If
        End Set
    End Property
    '
    Private _value16 As New SmartFloat
    '
    Public Property Value16() As String
        Get
            Return _value16.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value16", True)
            If value Is Nothing Then value = String.Empty
            If Not _value16.Equals(value) Then
                _value16.Text = value
                PropertyHasChanged("Value16")

            End If
        End Set
    End Property
    '
    Private _value17 As New SmartFloat
    '
    Public Property Value17() As String
        Get
            Return _value17.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value17", True)
            If value Is Nothing Then value = String.Empty
            If Not _value17.Equals(value) Then
                _value17.Text = value
                PropertyHasChanged("Value17")

            End If
        End Set
    End Property
    '
    Private _value18 As New SmartFloat
    '
    Public Property Value18() As String
        Get
            Return _value18.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value18", True)
            If value Is Nothing Then value = String.Empty
            If Not _value18.Equals(value) Then
                _value18.Text = value
                PropertyHasChanged("Value18")

            End If
        End Set
    End Property
    '
    Private _value19 As New SmartFloat
    '
    Public Property Value19() As String
        Get
            Return _value19.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value19", True)
            If value Is Nothing Then value = String.Empty
            If Not _value19.Equals(value) Then
                _value19.Text = value
                PropertyHasChanged("Value19")

            End If
        End Set
    End Property
    '
    Private _value20 As New SmartFloat
    '
    Public Property Value20() As String
        Get
            Return _value20.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value20", True)
            If value Is Nothing Then value = String.Empty
            ' Value20 is also read by IsZero, which needs every amount and the base salary to be
            ' zero before it returns True.
            If Not _value20.Equals(value) Then
                _value20.Text = value
                PropertyHasChanged("Value20")

            End If
        End Set
    End Property
    '
    Private _value21 As New SmartFloat
    '
    Public Property Value21() As String
        Get
            Return _value21.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value21", True)
            If value Is Nothing Then value = String.Empty
            If Not _value21.Equals(value) Then
                _value21.Text = value
                PropertyHasChanged("Value21")

            End If
        End Set
    End Property
    '
    Private _value22 As New SmartFloat
    '
    Public Property Value22() As String
        Get
            Return _value22.SignedText

        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value22", True)
            If value Is Nothing Then value = String.Empty
            If Not _value22.Equals(value) Then
                _value22.Text = value
                PropertyHasChanged("Value22")

            End If
        End Set
    End Property
    '
    Private _value23 As New SmartFloat
    '
    Private _value24 As New SmartFloat
    '
    Public Property Value23() As String
        Get
            Return _value23.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value23", True)
            If value Is Nothing Then value = String.Empty
            If Not _value23.Equals(value) Then
                _value23.Text = value
                PropertyHasChanged("Value23")

            End If
        End Set
    End Property
    '
    Public Property Value24() As String
        Get
            ' The backing field _value24 is declared above Value23's property, next to _value23,
            ' not beside this property.
            Return _value24.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value24", True)
            If value Is Nothing Then value = String.Empty
            If Not _value24.Equals(value) Then
                _value24.Text = value
                PropertyHasChanged("Value24")

            End If
        End Set
    End Property
    '
    Private _value25 As New SmartFloat
    '
    Public Property Value25() As String
        Get
            Return _value25.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value25", True)
            If value Is Nothing Then value = String.Empty
            If Not _value25.Equals(value) Then
                _value25.Text = value
                PropertyHasChanged("Value25")

            End If
        End Set
    End Property
    '
    Private _value26 As New SmartFloat
    '
    Public Property Value26() As String
        Get
            Return _value26.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value26", True)
            If value Is Nothing Then value = String.Empty
            If Not _value26.Equals(value) Then
                _value26.Text = value
                PropertyHasChanged("Value26")

            End If
        End Set
    End Property
    '
    Private _value27 As New SmartFloat
    '
    Public Property Value27() As String
        Get
            Return _value27.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value27", True)
            If value Is Nothing Then value = String.Empty
            If Not _value27.Equals(value) Then
                _value27.Text = value
                PropertyHasChanged("Value27")

            End If
        End Set
    End Property
    '
    Private _value28 As New SmartFloat
    '
    Public Property Value28() As String
        Get
            ' A non-zero Value28 alone is enough to make IsZero return False, since that function
            ' joins all amounts with AndAlso.
            Return _value28.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value28", True)
            If value Is Nothing Then value = String.Empty
            If Not _value28.Equals(value) Then
                _value28.Text = value
                PropertyHasChanged("Value28")

            End If
        End Set
    End Property
    '
    Private _value29 As New SmartFloat
    '
    Public Property Value29() As String
        Get
            Return _value29.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value29", True)
            If value Is Nothing Then value = String.Empty
            If Not _value29.Equals(value) Then
                _value29.Text = value
                PropertyHasChanged("Value29")

            End If
        End Set
    End Property
    '
    Private _value30 As New SmartFloat
    '
    Public Property Value30() As String
        Get
            Return _value30.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value30", True)
            If value Is Nothing Then value = String.Empty
            If Not _value30.Equals(value) Then
                _value30.Text = value
                PropertyHasChanged("Value30")

            End If
        End Set
    End Property
    ''' <summary>
    ''' The decimal accessors for Value10 to Value30 are grouped here rather than beside their
    ''' properties.
    ''' </summary>
    Public ReadOnly Property SValue10() As Decimal
        Get
            ' These decimal views cover the amounts whose accessors were not placed beside their
            ' properties. Each reads the matching SmartFloat's Float.
            Return _value10.Float
        End Get
    End Property
    Public ReadOnly Property SValue11() As Decimal
        Get
            Return _value11.Float
        End Get
    End Property
    Public ReadOnly Property SValue12() As Decimal
        Get
            Return _value12.Float
        End Get
    End Property
    Public ReadOnly Property SValue13() As Decimal
        Get
            Return _value13.Float
        End Get
    End Property
    Public ReadOnly Property SValue14() As Decimal
        Get
            Return _value14.Float
        End Get
    End Property
    Public ReadOnly Property SValue15() As Decimal
        Get
            Return _value15.Float
        End Get
    End Property
    Public ReadOnly Property SValue16() As Decimal
        Get
            Return _value16.Float
        End Get
    End Property
    Public ReadOnly Property SValue17() As Decimal
        Get
            Return _value17.Float
        End Get
    End Property
    Public ReadOnly Property SValue18() As Decimal
        Get
            Return _value18.Float
        End Get
    End Property
    Public ReadOnly Property SValue19() As Decimal
        Get
            Return _value19.Float
        End Get
    End Property
    Public ReadOnly Property SValue20() As Decimal
        Get
            Return _value20.Float
        End Get
    End Property
    Public ReadOnly Property SValue21() As Decimal
        Get
            Return _value21.Float
        End Get
    End Property
    Public ReadOnly Property SValue22() As Decimal
        Get
            Return _value22.Float
        End Get
    End Property
    Public ReadOnly Property SValue23() As Decimal
        Get
            Return _value23.Float
        End Get
    End Property
    Public ReadOnly Property SValue24() As Decimal
        Get
            Return _value24.Float
        End Get
    End Property
    Public ReadOnly Property SValue25() As Decimal
        Get
            Return _value25.Float
        End Get
    End Property
    Public ReadOnly Property SValue26() As Decimal
        Get
            Return _value26.Float
        End Get
    End Property
    Public ReadOnly Property SValue27() As Decimal
        Get
            Return _value27.Float
        End Get
    End Property
    Public ReadOnly Property SValue28() As Decimal
        Get
            Return _value28.Float
        End Get
    End Property
    Public ReadOnly Property SValue29() As Decimal
        Get
            Return _value29.Float
        End Get
    End Property
    Public ReadOnly Property SValue30() As Decimal
        Get
            ' This is the last decimal accessor. IsZero reads _value30.Float directly rather than
            ' going through this property.
            Return _value30.Float
        End Get
    End Property
    '
    Private _extDesc1 As String
    '
    Public Property ExtDesc1() As String
        Get
            ' ExtDesc1 also works as the notes field: Post replaces it, Approve and UnApprove put
            ' text in front of it, and CloneEPR leaves it as copied.
            Return _extDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            ' A user edit here can later be overwritten by Post or extended by Approve and
            ' UnApprove, which write the field directly without calling this setter.
            If Not _extDesc1.Equals(value) Then
                _extDesc1 = value
                PropertyHasChanged("ExtDesc1")

            End If
        End Set
    End Property
    '
    Private _extDesc2 As String
    '
    Public Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc2.Equals(value) Then
                _extDesc2 = value
                PropertyHasChanged("ExtDesc2")

            End If
        End Set
    End Property
    '
    Private _extDesc3 As String
    '
    Public Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc3.Equals(value) Then
                ' EXT_DESC3 is trimmed on both sides when saved. ImportEPR also trims both sides,
                ' while FetchObject trims only the end.
                _extDesc3 = value
                PropertyHasChanged("ExtDesc3")

            End If
        End Set
    End Property
    '
    Private _extDesc4 As String
    '
    Public Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc4.Equals(value) Then
                _extDesc4 = value
                PropertyHasChanged("ExtDesc4")

            End If
        End Set
    End Property
    '
    Private _extDesc5 As String
    '
    Public Property ExtDesc5() As String
        Get
            Return _extDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc5.Equals(value) Then
                ' ExtDesc5 is the last description field. FetchObject, ImportEPR and
                ' AddInsertParameters each handle all five.
                _extDesc5 = value
                PropertyHasChanged("ExtDesc5")

            End If
        End Set
    End Property
    '
#Region " ID Management region"

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two lines with the same journal and line
    ''' numbers count as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return String.Format("{0:0000000000}:{1:00000}", _jrnalNo, _jrnalLine)

    End Function

    ''' <summary>
    ''' The other object is read through ToString and must give "journal:line" text. The two numbers
    ''' are compared as integers, not as strings.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The pattern yields the text before the first colon and the text after each colon, so
        ' "0000000042:00003" splits into "0000000042" and "00003". The ID must contain a colon, or
        ' there is no second match to read.
        Dim TargetParts = IDObject.ToString, _
            partitions = Regex.Matches(TargetParts, "(?<=[\:])[^\:]*|^[^\:]*"), _
            targetJrnalNo = partitions(0).Value.Trim.ToInteger, targetJrnalLine = partitions(1).Value.Trim.ToInteger
        ' Ordering is by journal number first, then by line within the same journal.
        If (_jrnalNo < targetJrnalNo) Then
            ' For example, this line at 42:3 compared with "0000000043:00001" gives -1, because
            ' the journal number decides before the line is looked at.
            Return -1
        ElseIf (_jrnalNo > targetJrnalNo) Then
            Return 1
        Else
            If (_jrnalLine < targetJrnalLine) Then
                Return -1
            ElseIf (_jrnalLine > targetJrnalLine) Then
                Return 1
            Else
                ' Zero only when both numbers match, which is the same condition under which two
                ' GetIdValue strings are equal.
                Return 0
            End If
        End If
    End Function

#End Region

#Region " Other Properties "
    ''' <summary>
    ''' This name has no lookup fallback. It holds only what FetchObject read from the employee
    ''' join.
    ''' </summary>
    Private _otherName As String
    ''' <summary>
    ''' Read-only, and filled only when loaded from the table.
    ''' </summary>
    Public ReadOnly Property OtherName()
        Get
            ' A line built by ImportEPR, BlankEPR or the parameterless NewEPR gets no value from
            ' this class for this field.
            Return _otherName
        End Get
    End Property
    '
    Private _firstName As String
    ''' <summary>
    ''' With no As clause this property, like OtherName, MidName and LastName, is typed Object to
    ''' callers.
    ''' </summary>
    Public ReadOnly Property FirstName()
        Get
            ' The loaded first name is used when present; otherwise it is looked up in EMPInfoList
            ' by employee code.
            Return _firstName.Nz(EMPInfoList.GetEMPInfo(_emplCode).FirstName)
        End Get
    End Property
    '
    Private _midName As String
    Public ReadOnly Property MidName()
        Get
            ' The lookup is an ordinary argument to Nz, so EMPInfoList.GetEMPInfo runs on every
            ' read, even when a loaded middle name is present.
            Return _midName.Nz(EMPInfoList.GetEMPInfo(_emplCode).MidName)
        End Get
    End Property
    '
    Private _lastName As String
    Public ReadOnly Property LastName()
        Get
            ' With an unknown employee code, the result depends on what EMPInfoList.GetEMPInfo
            ' returns for a code that is not on its list.
            Return _lastName.Nz(EMPInfoList.GetEMPInfo(_emplCode).LastName)
        End Get
    End Property
    '
#End Region

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' CheckRules clears this each time it gets past its IsValid guard.
    ''' </summary>
    Private _suppressValidation As Boolean
    ''' <summary>
    ''' ImportEPR calls this after writing fields directly, since direct writes raise no rule checks
    ''' of their own.
    ''' </summary>
    Friend Sub CheckRules()
        ' When the object is already invalid, the broken rules are left as they stand and nothing
        ' is re-checked. Only the employee, period, date and analysis fields are re-checked here,
        ' not every rule in the schema.
        If Not Me.IsValid Then Return

        _suppressValidation = False
        ' Each call reruns every rule on that property in priority order. For EmplCode that covers
        ' the required check, if the schema sets one, and then the live-code check.
        ValidationRules.CheckRules("EmplCode")
        ValidationRules.CheckRules("Period")
        ValidationRules.CheckRules("TransDate")
        ValidationRules.CheckRules("AnalY0")
        ValidationRules.CheckRules("AnalY1")
        ValidationRules.CheckRules("AnalY2")
        ValidationRules.CheckRules("AnalY3")
        ValidationRules.CheckRules("AnalY4")
        ValidationRules.CheckRules("AnalY5")
        ValidationRules.CheckRules("AnalY6")
        ValidationRules.CheckRules("AnalY7")
        ValidationRules.CheckRules("AnalY8")
        ' The amounts, descriptions and extension dates are not re-checked here, so their schema
        ' rules only run on property changes or a full ValidationRules.CheckRules call such as the
        ' one in GetEPR.
        ValidationRules.CheckRules("AnalY9")

    End Sub

    ''' <summary>
    ''' These rules are added whatever the schema says, so EmplCode and Period always get their
    ''' lookup checks.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ' These two rules run at priority 1, after the priority 0 required checks added in
        ' AddBusinessRules.
        ValidationRules.AddRule(AddressOf EMPInfoList.ContainsLiveCode, "EmplCode", 1)
        ' A period that HRBDInfo.ContainsValidPeriod rejects leaves the object invalid, and Save
        ' then throws instead of saving.
        ValidationRules.AddRule(AddressOf HRBDInfo.ContainsValidPeriod, "Period", 1)
    End Sub

    ''' <summary>
    ''' CSLA calls this to build the rule set for the type. The shared lookup rules go in first,
    ''' then one pass over the schema fields.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' Because EmplCode and Period already hold priority 1 rules, a schema regex on either
        ' field adds a second rule at the same priority.
        AddSharedCommonRules()

        ' The class schema's field list drives the rules. A required field gets a non-empty check,
        ' and a field with a pattern gets a regex check. A field listed in CATMAPInfoList must
        ' hold a live code from LKUInfoList. One field can get all three.
        For Each fld As ClassField In ClassSchema(Of EPR)._fieldList
            ' A field can be required without a pattern or lookup, and the reverse. Each of the
            ' three checks is decided separately.
            If fld.Required Then
                ' Priority 0 runs first. Under CSLA's default threshold, a broken priority 0 rule
                ' stops the higher-numbered rules for that property from running.
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
            End If

            ' The pattern comes from the schema entry and is wrapped in RegExRuleArgs. An empty or
            ' missing pattern adds no rule.
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                    New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            End If

            ' Priority 2 puts the lookup last. Under CSLA's default threshold, a value that
            ' already fails its regex at priority 1 does not also go to the lookup.
            If CATMAPInfoList.ContainsCode(fld.FieldName) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            End If
        Next

        ' The base call comes after all schema rules are in place.
        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Reports whether any of the given references already appears on a payroll line. The count is
    ''' not limited to one reference, so a match on any one gives True.
    ''' </summary>
    Public Shared Function Treference_Exists(ByVal refs As List(Of String)) As Boolean
        ' Each reference becomes a Unicode literal with single quotes doubled, so {"A1", "O'B"}
        ' gives N'A1',N'O''B'. refs must hold at least one entry so the IN list is not empty.
        Dim vals As String = String.Join(",", (From _ref As String In refs Select "N'" & Replace(_ref, "'", "''") & "'").ToArray())
        ' The table name ends with the current business entity code, so only that entity's payroll
        ' lines are searched.
        Dim sql As String = (<Script>
                              SELECT count(JRNAL_NO) FROM velvatix_HR_PAYROLL<%= velvatixContext.CurrentBECode() %> WHERE TREFERENCE IN(<%= vals %>)
                          </Script>).Value.Trim
        ' True when any payroll line in the current business entity's table already uses one of
        ' the references.
        Return SQLCommander.GetScalarInteger(sql) <> 0
    End Function

    ''' <summary>
    ''' This builds the object directly, without the data portal, so DataPortal_Create and its rule
    ''' check do not run for the blank object.
    ''' </summary>
    Public Shared Function BlankEPR() As EPR

        ' The key fields keep their Integer default until DataPortal_Insert gives them a journal
        ' number.
        Return New EPR()
    End Function

    ''' <summary>
    ''' Going through DataPortal.Create runs DataPortal_Create, which runs locally and checks every
    ''' rule on the new object.
    ''' </summary>
    Public Shared Function NewEPR(ByVal pJrnalNo As Integer, ByVal pJrnalLine As Integer) As EPR

        ' Both arguments are ignored and the key starts at 0/0. DataPortal_Insert assigns the real
        ' journal number when the object is first saved.
        Return DataPortal.Create(Of EPR)(New Criteria(0, 0))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As EPR
        ' ID is ignored; the key is assigned on insert.
        Return NewEPR(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' The one-row fetch by key. Use GetEPR with a reader instead when a result set is already
    ''' open.
    ''' </summary>
    Public Shared Function GetEPR(ByVal pJrnalNo As Integer, ByVal pJrnalLine As Integer) As EPR

        ' DataPortal_Fetch reads at most the first matching row. With no row the returned object
        ' keeps default values, and the full rule check follows.
        Dim retVal As EPR = DataPortal.Fetch(Of EPR)(New Criteria(pJrnalNo, pJrnalLine))
        ' Rules run right after loading, so a stored line that fails the current rules shows as
        ' invalid at once.
        retVal.ValidationRules.CheckRules()
        Return retVal
    End Function

    ''' <summary>
    ''' This is the IGenPartObject entry point. getBO1 forwards to it.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As EPR
        ' For "42:3", the start-of-text branch matches "42" and the lookbehind branch matches "3".
        ' Text with no colon yields only one match, so there is no second part to read.
        Dim IDParts = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        ' ID must be in the "journal:line" form produced by GetIdValue.
        Return GetEPR(IDParts(0).Value.Trim.ToInteger, IDParts(1).Value.Trim.ToInteger)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object.
    ''' </summary>
    Public Shared Sub DeleteEPR(ByVal pJrnalNo As Integer, ByVal pJrnalLine As Integer)

        ' The row is removed directly by DataPortal_Delete, so a line's posted or locked state is
        ' not consulted on this path.
        DataPortal.Delete(New Criteria(pJrnalNo, pJrnalLine))
    End Sub

    ''' <summary>
    ''' Overrides the CSLA save so that these checks run before the data portal is called.
    ''' </summary>
    Public Overloads Overrides Function Save() As EPR
        ' Saving a clean object is an error here, not a no-op.
        If Not IsDirty Then Throw New ValidationException(ResStr("NOTDIRTY"))
        ' In CSLA, IsSavable also depends on validity. Once the dirty check has passed, this
        ' mostly fails because of broken rules, and the message names the object through the EPR
        ' resource text.
        If Not IsSavable Then Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("EPR")))

        ' ApplyEdit commits any open edit level, so the saved state includes pending edits.
        Me.ApplyEdit()

        ' The base Save returns the object that came back from the data portal. Callers must keep
        ' using that returned instance, not this one.
        Return MyBase.Save()
    End Function
    ''' <summary>
    ''' ID is not used; the copy gets its key when it is inserted.
    ''' </summary>
    Public Function CloneEPR(ByVal ID As String) As EPR
        ' Clone gives a copy with the same field values, including the loaded names. The lines
        ' below then reset the key and the posting.
        Dim retVal As EPR = MyBase.Clone

        ' The key goes back to 0 so DataPortal_Insert gives the copy a new journal number. The
        ' posting fields are cleared so the copy starts unlocked.
        retVal._jrnalNo = Nothing
        ' With both key fields back at zero, the copy can never update the source row, even before
        ' DataPortal_Insert renumbers it.
        retVal._jrnalLine = Nothing
        ' An empty poster means isLocked is False and LockMe is True for the copy.
        retVal._postedBy = String.Empty
        retVal._postedDate.Text = String.Empty
        ' MarkNew makes the next Save insert a new row instead of updating the source line's row.
        retVal.MarkNew()
        ' ApplyEdit commits any open edit level on the copy, so the reset key and cleared posting
        ' become part of its accepted state.
        retVal.ApplyEdit()

        Return retVal
    End Function
    '
    Public Function IsZero() As Boolean
        ' True only when the base salary and all thirty values are zero. Any non-zero amount makes
        ' the line non-zero.
        Return _
        _baseSalary.Float = 0 AndAlso _
        _value01.Float = 0 AndAlso _
        _value02.Float = 0 AndAlso _
        _value03.Float = 0 AndAlso _
        _value04.Float = 0 AndAlso _
        _value05.Float = 0 AndAlso _
        _value06.Float = 0 AndAlso _
        _value07.Float = 0 AndAlso _
        _value08.Float = 0 AndAlso _
        _value09.Float = 0 AndAlso _
        _value10.Float = 0 AndAlso _
        _value11.Float = 0 AndAlso _
        _value12.Float = 0 AndAlso _
        _value13.Float = 0 AndAlso _
        _value14.Float = 0 AndAlso _
        _value15.Float = 0 AndAlso _
        _value16.Float = 0 AndAlso _
        _value17.Float = 0 AndAlso _
        _value18.Float = 0 AndAlso _
        _value19.Float = 0 AndAlso _
        _value20.Float = 0 AndAlso _
        _value21.Float = 0 AndAlso _
        _value22.Float = 0 AndAlso _
        _value23.Float = 0 AndAlso _
        _value24.Float = 0 AndAlso _
        _value25.Float = 0 AndAlso _
        _value26.Float = 0 AndAlso _
        _value27.Float = 0 AndAlso _
        _value28.Float = 0 AndAlso _
        _value29.Float = 0 AndAlso _
        _value30.Float = 0
    End Function
    '
    Friend Shared Function ImportEPR(ByVal xele As XElement) As EPR
        ' Fields are written directly rather than through the properties. No write permission
        ' check is made and no change events are raised while importing.
        Dim retval As New EPR
        ' All writes inside this block go to the new object's private fields. The property setters
        ' and their permission checks are not used.
        With retval
            ' Any exception from an attribute or a Smart type assignment lands in the Catch below,
            ' and no object is returned.
            Try
                '               SITE, 
                ._treference = xele.@Treference.Nz(String.Empty).TrimEnd
                ' The period and dates are trimmed on both sides, while the reference and
                ' description lose only trailing spaces.
                ._transDate.Text = xele.@TransDate.Nz(String.Empty).Trim
                ._period.Text = xele.@Period.Nz(String.Empty).Trim()
                ' Leading spaces in an imported description are kept in memory, but
                ' AddInsertParameters trims them when the line is saved.
                ._descriptn = xele.@Descriptn.Nz(String.Empty).TrimEnd
                ' The employee code is read from the AccntCode attribute.
                ._emplCode = xele.@AccntCode.Nz(String.Empty).Trim
                ' A missing amount attribute falls back to 0.
                ._baseSalary.Text = xele.@BaseSalary.Nz(0).Trim
                ' The first pass fills the analysis codes from the AnalT attributes, which match
                ' the ANAL_T column names.
                ._analY0 = xele.@AnalT0.Nz(String.Empty).Trim
                ._analY1 = xele.@AnalT1.Nz(String.Empty).Trim
                ._analY2 = xele.@AnalT2.Nz(String.Empty).Trim
                ._analY3 = xele.@AnalT3.Nz(String.Empty).Trim
                ._analY4 = xele.@AnalT4.Nz(String.Empty).Trim
                ._analY5 = xele.@AnalT5.Nz(String.Empty).Trim
                ._analY6 = xele.@AnalT6.Nz(String.Empty).Trim
                ._analY7 = xele.@AnalT7.Nz(String.Empty).Trim
                ._analY8 = xele.@AnalT8.Nz(String.Empty).Trim
                ._analY9 = xele.@AnalT9.Nz(String.Empty).Trim
                ' AnalY attributes override the AnalT ones when present. With only AnalT3="X",
                ' AnalY3 is "X". With AnalT3="X" and AnalY3="Y", it is "Y".
                ._analY0 = xele.@AnalY0.Nz(._analY0).Trim
                ._analY1 = xele.@AnalY1.Nz(._analY1).Trim
                ._analY2 = xele.@AnalY2.Nz(._analY2).Trim
                ._analY3 = xele.@AnalY3.Nz(._analY3).Trim
                ._analY4 = xele.@AnalY4.Nz(._analY4).Trim
                ._analY5 = xele.@AnalY5.Nz(._analY5).Trim
                ._analY6 = xele.@AnalY6.Nz(._analY6).Trim
                ._analY7 = xele.@AnalY7.Nz(._analY7).Trim
                ._analY8 = xele.@AnalY8.Nz(._analY8).Trim
                ._analY9 = xele.@AnalY9.Nz(._analY9).Trim
                ' An absent date attribute becomes an empty string, which SmartDate then holds as
                ' its empty value.
                ._extDate1.Text = xele.@ExtDate1.Nz(String.Empty).Trim
                ._extDate2.Text = xele.@ExtDate2.Nz(String.Empty).Trim
                ._extDate3.Text = xele.@ExtDate3.Nz(String.Empty).Trim
                ._extDate4.Text = xele.@ExtDate4.Nz(String.Empty).Trim
                ._extDate5.Text = xele.@ExtDate5.Nz(String.Empty).Trim
                ' The descriptions are trimmed on both sides. The notes in ExtDesc1 start from the
                ' imported text until Post or Approve changes it.
                ._extDesc1 = xele.@ExtDesc1.Nz(String.Empty).Trim
                ._extDesc2 = xele.@ExtDesc2.Nz(String.Empty).Trim
                ._extDesc3 = xele.@ExtDesc3.Nz(String.Empty).Trim
                ._extDesc4 = xele.@ExtDesc4.Nz(String.Empty).Trim
                ._extDesc5 = xele.@ExtDesc5.Nz(String.Empty).Trim

                ' No key, ConvCode, EntryBy or posting attribute is read, so an imported line
                ' starts unposted and has its key assigned on insert.
                ._value01.Text = xele.@Value01.Nz(0).Trim
                ._value02.Text = xele.@Value02.Nz(0).Trim
                ._value03.Text = xele.@Value03.Nz(0).Trim
                ._value04.Text = xele.@Value04.Nz(0).Trim
                ._value05.Text = xele.@Value05.Nz(0).Trim
                ._value06.Text = xele.@Value06.Nz(0).Trim
                ._value07.Text = xele.@Value07.Nz(0).Trim
                ._value08.Text = xele.@Value08.Nz(0).Trim
                ._value09.Text = xele.@Value09.Nz(0).Trim
                ._value10.Text = xele.@Value10.Nz(0).Trim
                '
                ._value11.Text = xele.@Value11.Nz(0).Trim
                ._value12.Text = xele.@Value12.Nz(0).Trim
                ._value13.Text = xele.@Value13.Nz(0).Trim
                ._value14.Text = xele.@Value14.Nz(0).Trim
                ._value15.Text = xele.@Value15.Nz(0).Trim
                ._value16.Text = xele.@Value16.Nz(0).Trim
                ._value17.Text = xele.@Value17.Nz(0).Trim
                ._value18.Text = xele.@Value18.Nz(0).Trim
                ._value19.Text = xele.@Value19.Nz(0).Trim
                ._value20.Text = xele.@Value20.Nz(0).Trim
                '
                ._value21.Text = xele.@Value21.Nz(0).Trim
                ._value22.Text = xele.@Value22.Nz(0).Trim
                ._value23.Text = xele.@Value23.Nz(0).Trim
                ._value24.Text = xele.@Value24.Nz(0).Trim
                ._value25.Text = xele.@Value25.Nz(0).Trim
                ._value26.Text = xele.@Value26.Nz(0).Trim
                ._value27.Text = xele.@Value27.Nz(0).Trim
                ._value28.Text = xele.@Value28.Nz(0).Trim
                ._value29.Text = xele.@Value29.Nz(0).Trim
                ._value30.Text = xele.@Value30.Nz(0).Trim
                ' Rules are checked only when every field was read without error.
                .CheckRules()
            Catch ex As Exception
                ' A failure is logged and passed on to the caller, so no partially filled
                ' object is returned.
                TextLogger.Log(ex)
                ' The rethrow keeps the original exception and its stack, so callers see the real
                ' cause after it has been logged.
                Throw
            End Try
        End With
        ' The object comes back even when CheckRules leaves it invalid. Callers must test IsValid,
        ' or Save will throw.
        Return retval
    End Function
    '
    Public Shared Function NewEPR() As EPR
        ' This overload builds the object directly. NewEPR with two arguments goes through the
        ' data portal and runs the rules in DataPortal_Create.
        Return New EPR
    End Function
    ''' <summary>
    ''' Loads from a reader the caller has already moved onto a row. The flag goes to the
    ''' constructor that reads that row.
    ''' </summary>
    Public Shared Function GetEPR(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As EPR
        ' The object is not marked as a child here, so it saves on its own through Save and the
        ' data portal.
        Return New EPR(dr, SuppressValidation)
    End Function

    ''' <summary>
    ''' For lines read as part of an EPRList. The reader must already be on the row to load.
    ''' </summary>
    Public Shared Function GetEPRChild(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As EPR
        Dim ret As New EPR(dr, SuppressValidation)
        ' As a child, the line is saved through its parent EPRList using Insert, Update and
        ' DeleteSelf, not on its own.
        ret.MarkAsChild()
        Return ret
    End Function
    '
    Public Sub Post(ByVal pNotes As String)
        ' Posting happens only once. A line that already has a poster is left unchanged, including
        ' its notes.
        If String.IsNullOrEmpty(_postedBy) Then
            ' From this point isLocked is True and LockingMessage names this user.
            _postedBy = velvatixContext.CurrentUserCode
            ' The date is set through the holder's Date member, not through Text, using the
            ' machine's current date.
            _postedDate.Date = Today
            ' The notes replace whatever ExtDesc1 held.
            _extDesc1 = pNotes
            ' The posting fields have no setters, so a change event on EntryBy is raised to mark
            ' the object dirty and rerun that property's rules.
            PropertyHasChanged("EntryBy")
        End If
    End Sub

    ''' <summary>
    ''' DataPortal_Fetch calls this. FetchObject reads the columns and this wrapper adds the state
    ''' change.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)

        ' Every field is overwritten from the row, including the key and the poster.
        FetchObject(dr)

        ' MarkOld makes the next save an update of this row.
        MarkOld()
    End Sub

    ''' <summary>
    ''' The result set must hold the payroll columns plus OTHER_NAME, FIRST_NAME, MID_NAME and
    ''' LAST_NAME, which the employee join in DataPortal_Fetch provides.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)

        With dr

            ' The key is read first, and it is the only part stored as Int32 without going through
            ' a Smart type.
            _jrnalNo = .GetInt32("JRNAL_NO")
            _jrnalLine = .GetInt32("JRNAL_LINE")
            ' Period and the dates are stored as integers and converted through Text.
            _period.Text = .GetInt32("PERIOD")
            _transDate.Text = .GetInt32("TRANS_DATE")
            ' Trailing spaces from the stored text are dropped.
            _treference = .GetString("TREFERENCE").TrimEnd
            ' TrimEnd keeps leading spaces from the table, so a stored " x" comes back as " x".
            _descriptn = .GetString("DESCRIPTN").TrimEnd
            _emplCode = .GetString("EMPL_CODE").TrimEnd
            _entryBy = .GetString("ENTRY_BY").TrimEnd
            _entryDate.Text = .GetInt32("ENTRY_DATE")
            ' A non-blank POSTED_BY makes the loaded line locked at once.
            _postedBy = .GetString("POSTED_BY").TrimEnd
            _postedDate.Text = .GetInt32("POSTED_DATE")
            _convCode = .GetString("CONV_CODE").TrimEnd
            ' The ANAL_T columns load into the AnalY fields, the same mapping AddInsertParameters
            ' uses in reverse.
            _analY0 = .GetString("ANAL_T0").TrimEnd
            _analY1 = .GetString("ANAL_T1").TrimEnd
            _analY2 = .GetString("ANAL_T2").TrimEnd
            _analY3 = .GetString("ANAL_T3").TrimEnd
            _analY4 = .GetString("ANAL_T4").TrimEnd
            _analY5 = .GetString("ANAL_T5").TrimEnd
            _analY6 = .GetString("ANAL_T6").TrimEnd
            _analY7 = .GetString("ANAL_T7").TrimEnd
            _analY8 = .GetString("ANAL_T8").TrimEnd
            _analY9 = .GetString("ANAL_T9").TrimEnd
            _extDate1.Text = .GetInt32("EXT_DATE1")
            _extDate2.Text = .GetInt32("EXT_DATE2")
            _extDate3.Text = .GetInt32("EXT_DATE3")
            _extDate4.Text = .GetInt32("EXT_DATE4")
            _extDate5.Text = .GetInt32("EXT_DATE5")
            ' The decimal is turned into text on assignment and parsed again by SmartFloat, and
            ' Float later gives the number back for IsZero and the S accessors.
            _baseSalary.Text = .GetDecimal("BASE_SALARY")
            _value01.Text = .GetDecimal("VALUE01")
            _value02.Text = .GetDecimal("VALUE02")
            _value03.Text = .GetDecimal("VALUE03")
            _value04.Text = .GetDecimal("VALUE04")
            _value05.Text = .GetDecimal("VALUE05")
            _value06.Text = .GetDecimal("VALUE06")
            _value07.Text = .GetDecimal("VALUE07")
            _value08.Text = .GetDecimal("VALUE08")
            _value09.Text = .GetDecimal("VALUE09")
            _value10.Text = .GetDecimal("VALUE10")
            _value11.Text = .GetDecimal("VALUE11")
            _value12.Text = .GetDecimal("VALUE12")
            _value13.Text = .GetDecimal("VALUE13")
            _value14.Text = .GetDecimal("VALUE14")
            _value15.Text = .GetDecimal("VALUE15")
            _value16.Text = .GetDecimal("VALUE16")
            _value17.Text = .GetDecimal("VALUE17")
            _value18.Text = .GetDecimal("VALUE18")
            _value19.Text = .GetDecimal("VALUE19")
            _value20.Text = .GetDecimal("VALUE20")
            _value21.Text = .GetDecimal("VALUE21")
            _value22.Text = .GetDecimal("VALUE22")
            _value23.Text = .GetDecimal("VALUE23")
            _value24.Text = .GetDecimal("VALUE24")
            _value25.Text = .GetDecimal("VALUE25")
            _value26.Text = .GetDecimal("VALUE26")
            _value27.Text = .GetDecimal("VALUE27")
            _value28.Text = .GetDecimal("VALUE28")
            _value29.Text = .GetDecimal("VALUE29")
            _value30.Text = .GetDecimal("VALUE30")
            _extDesc1 = .GetString("EXT_DESC1").TrimEnd
            _extDesc2 = .GetString("EXT_DESC2").TrimEnd
            _extDesc3 = .GetString("EXT_DESC3").TrimEnd
            _extDesc4 = .GetString("EXT_DESC4").TrimEnd
            _extDesc5 = .GetString("EXT_DESC5").TrimEnd
            'Other properties
            _otherName = .GetString("OTHER_NAME").TrimEnd
            ' When the left join finds no employee these columns are null. SafeDataReader turns
            ' the nulls into empty strings, and the name properties then fall back to EMPInfoList.
            _firstName = .GetString("FIRST_NAME").TrimEnd
            _midName = .GetString("MID_NAME").TrimEnd
            _lastName = .GetString("LAST_NAME").TrimEnd


        End With

    End Sub

    ''' <summary>
    ''' The parent EPRList calls this with its open connection. The line is written under whatever
    ''' key it already holds.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlConnection, ByVal parent As EPRList)
        ' Clean lines are skipped, so unchanged lines cost no round trip.
        If Not IsDirty Then Return
        ' There is no SyncLock and no renumbering here, unlike DataPortal_Insert.
        ExecuteInsert(cn, parent)

    End Sub

    ''' <summary>
    ''' The parent list supplies both the connection and the _DTB suffix for the procedure name.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlConnection, ByVal parent As EPRList)
        ' The command is made on the caller's connection, so the list's SQL work for all its lines
        ' goes through that one connection.
        Using cm As SqlCommand = cn.CreateSQLCommand
            ' CommandType must be StoredProcedure because CommandText holds only a procedure name.
            cm.CommandType = CommandType.StoredProcedure
            ' The procedure name uses the parent list's _DTB. DataPortal_Insert and
            ' DataPortal_Update use the current business entity code instead.
            cm.CommandText = (<Script>
                                  velvatix_EPR<%= parent._DTB %>_InsertUpdate
                              </Script>).Value.Trim()

            ' The same procedure and parameter set serve both insert and update.
            AddInsertParameters(cm)

            ' No result is read back, so the line keeps its key and its dirty state as they were
            ' when the procedure ran.
            cm.ExecuteNonQuery()

        End Using

    End Sub
    ''' <summary>
    ''' The full parameter set is built by name. For a stored procedure the order of the calls does
    ''' not matter, but each name must match one that the procedure declares.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        ' _SITE has no property and is not set anywhere shown in this class. The parameter carries
        ' whatever the field holds.
        cm.Parameters.AddWithValue("@SITE", _SITE)
        cm.Parameters.AddWithValue("@JRNAL_NO", _jrnalNo)
        cm.Parameters.AddWithValue("@JRNAL_LINE", _jrnalLine)
        ' Period, dates and amounts go through DBValue, so their Smart holders decide the value
        ' sent for each column.
        cm.Parameters.AddWithValue("@PERIOD", _period.DBValue)
        cm.Parameters.AddWithValue("@TRANS_DATE", _transDate.DBValue)
        ' Strings are trimmed on both ends before saving, whereas loading only trims the end.
        cm.Parameters.AddWithValue("@TREFERENCE", _treference.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@EMPL_CODE", _emplCode.Trim)
        cm.Parameters.AddWithValue("@ENTRY_BY", _entryBy.Trim)
        ' Entry date and poster are sent on every save, so an update also rewrites the posting
        ' state held in memory.
        cm.Parameters.AddWithValue("@ENTRY_DATE", _entryDate.DBValue)
        cm.Parameters.AddWithValue("@POSTED_BY", _postedBy.Trim)
        cm.Parameters.AddWithValue("@POSTED_DATE", _postedDate.DBValue)
        cm.Parameters.AddWithValue("@CONV_CODE", _convCode.Trim)
        ' The AnalY fields go back to the ANAL_T columns they were loaded from.
        cm.Parameters.AddWithValue("@ANAL_T0", _analY0.Trim)
        cm.Parameters.AddWithValue("@ANAL_T1", _analY1.Trim)
        cm.Parameters.AddWithValue("@ANAL_T2", _analY2.Trim)
        cm.Parameters.AddWithValue("@ANAL_T3", _analY3.Trim)
        cm.Parameters.AddWithValue("@ANAL_T4", _analY4.Trim)
        cm.Parameters.AddWithValue("@ANAL_T5", _analY5.Trim)
        cm.Parameters.AddWithValue("@ANAL_T6", _analY6.Trim)
        cm.Parameters.AddWithValue("@ANAL_T7", _analY7.Trim)
        cm.Parameters.AddWithValue("@ANAL_T8", _analY8.Trim)
        cm.Parameters.AddWithValue("@ANAL_T9", _analY9.Trim)
        cm.Parameters.AddWithValue("@EXT_DATE1", _extDate1.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE2", _extDate2.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE3", _extDate3.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE4", _extDate4.DBValue)
        cm.Parameters.AddWithValue("@EXT_DATE5", _extDate5.DBValue)
        ' BASE_SALARY and the thirty VALUE parameters come from SmartFloat.DBValue, not from the
        ' displayed SignedText.
        cm.Parameters.AddWithValue("@BASE_SALARY", _baseSalary.DBValue)
        cm.Parameters.AddWithValue("@VALUE01", _value01.DBValue)
        cm.Parameters.AddWithValue("@VALUE02", _value02.DBValue)
        cm.Parameters.AddWithValue("@VALUE03", _value03.DBValue)
        cm.Parameters.AddWithValue("@VALUE04", _value04.DBValue)
        cm.Parameters.AddWithValue("@VALUE05", _value05.DBValue)
        cm.Parameters.AddWithValue("@VALUE06", _value06.DBValue)
        cm.Parameters.AddWithValue("@VALUE07", _value07.DBValue)
        cm.Parameters.AddWithValue("@VALUE08", _value08.DBValue)
        cm.Parameters.AddWithValue("@VALUE09", _value09.DBValue)
        cm.Parameters.AddWithValue("@VALUE10", _value10.DBValue)
        cm.Parameters.AddWithValue("@VALUE11", _value11.DBValue)
        cm.Parameters.AddWithValue("@VALUE12", _value12.DBValue)
        cm.Parameters.AddWithValue("@VALUE13", _value13.DBValue)
        cm.Parameters.AddWithValue("@VALUE14", _value14.DBValue)
        cm.Parameters.AddWithValue("@VALUE15", _value15.DBValue)
        cm.Parameters.AddWithValue("@VALUE16", _value16.DBValue)
        cm.Parameters.AddWithValue("@VALUE17", _value17.DBValue)
        cm.Parameters.AddWithValue("@VALUE18", _value18.DBValue)
        cm.Parameters.AddWithValue("@VALUE19", _value19.DBValue)
        cm.Parameters.AddWithValue("@VALUE20", _value20.DBValue)
        cm.Parameters.AddWithValue("@VALUE21", _value21.DBValue)
        cm.Parameters.AddWithValue("@VALUE22", _value22.DBValue)
        cm.Parameters.AddWithValue("@VALUE23", _value23.DBValue)
        cm.Parameters.AddWithValue("@VALUE24", _value24.DBValue)
        cm.Parameters.AddWithValue("@VALUE25", _value25.DBValue)
        cm.Parameters.AddWithValue("@VALUE26", _value26.DBValue)
        cm.Parameters.AddWithValue("@VALUE27", _value27.DBValue)
        cm.Parameters.AddWithValue("@VALUE28", _value28.DBValue)
        cm.Parameters.AddWithValue("@VALUE29", _value29.DBValue)
        cm.Parameters.AddWithValue("@VALUE30", _value30.DBValue)
        ' These are the last parameters, and like all strings they are trimmed on both ends.
        cm.Parameters.AddWithValue("@EXT_DESC1", _extDesc1.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC2", _extDesc2.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC3", _extDesc3.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC4", _extDesc4.Trim)
        cm.Parameters.AddWithValue("@EXT_DESC5", _extDesc5.Trim)
    End Sub

    ''' <summary>
    ''' The list calls this for lines that already exist in the table.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As EPRList)
        ' The dirty check repeats the one in Insert, and either one alone would skip a clean line.
        If Not IsDirty Then Return

        ' Update reuses Insert, so both run the same InsertUpdate procedure.
        Insert(cn, parent)
    End Sub

    ''' <summary>
    ''' The parent EPRList calls this for lines it is deleting.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection, ByVal parent As EPRList)

        ' A clean line is not deleted here, and a new line has no row to delete.
        If Not IsDirty Then Return

        ' IsNew is checked after the dirty check, so a new line is never sent to the database
        ' here.
        If IsNew Then Exit Sub

        ' if we're not dirty then don't update the database
        Dim BECode As String = velvatixContext.CurrentBECode
        ' Single quotes in _SITE are doubled. The key numbers are integers and go in unquoted.
        ' Unlike DataPortal_Delete, this delete also matches on SITE.
        Dim sql As String = (<Script>
                                 DELETE velvatix_HR_PAYROLL<%= parent._DTB %> WHERE SITE='<%= Replace(_SITE, "'", "''") %>' AND JRNAL_NO=<%= _jrnalNo %> AND JRNAL_LINE=<%= _jrnalLine %>
                             </Script>).Value
        ' The command runs as plain text on the parent's connection, with the table suffix taken
        ' from the parent's _DTB as in ExecuteInsert.
        Using cm = cn.CreateSQLCommand
            cm.CommandText = sql.Trim
            ' The number of rows affected is not checked, so deleting an absent row gives no
            ' error.
            cm.ExecuteNonQuery()
        End Using
        ' MarkNew lets the same object be inserted again by a later save.
        MarkNew()

    End Sub

#End Region

#Region " CSLA Framework Hooks "

    ''' <summary>
    ''' RunLocal keeps creation on the client with no trip to the application server; only the rules
    ''' are run.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ' Checking every rule at creation makes a new line show its broken rules before the user
        ' edits it.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' The key comes from Criteria and goes into the SQL text as integers.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        ' ConnectionManager.GetManager shares one open connection among nested uses within the
        ' same data portal call.
        Using cn As ConnectionManager = ConnectionManager.GetManager

            ' The command text is plain SQL on the managed connection, with no stored procedure.
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand

                ' The left join keeps the payroll line even when no employee row matches.
                ' Employees are limited to the current business entity through DTB.
                cm.CommandText = (<Script>
SELECT p.* , e.OTHER_NAME,e.FIRST_NAME,e.MID_NAME,e.LAST_NAME
FROM velvatix_HR_PAYROLL<%= velvatixContext.CurrentBECode() %> p LEFT OUTER JOIN velvatix_HR_EMPL e ON p.EMPL_CODE=e.EMPL_CODE AND e.DTB='<%= velvatixContext.CurrentBECode() %>'
WHERE p.JRNAL_NO=<%= criteria._jrnalNo %> AND p.JRNAL_LINE=<%= criteria._jrnalLine %>
                                         </Script>).Value.Trim()

                ' SafeDataReader wraps the result so the string reads in FetchObject give empty
                ' strings instead of nulls.
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' With no matching row nothing is loaded, and the fields keep their defaults.
                    If dr.Read Then

                        ' If the join found more than one employee row, only the first is loaded.
                        Fetch(dr)
                    End If
                End Using
            End Using
        End Using

    End Sub

    Protected Overrides Sub DataPortal_Insert()
        ' The lock spans reading MAX(JRNAL_NO) and the insert, so two saves in this process cannot
        ' take the same journal number. The lock object is Shared, so it covers every EPR
        ' instance, but it does not reach other processes or machines writing to the same table.
        SyncLock _lockObj
            ' The connection is opened inside the lock, so waiting saves hold no connection while
            ' they wait.
            Using cn As ConnectionManager = ConnectionManager.GetManager()
                ' The new number is read on the same connection, just before the insert and under
                ' the same lock.
                GetNextJournalNo(cn.Connection)
                Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = (<Script>
                                          velvatix_EPR<%= velvatixContext.CurrentBECode() %>_InsertUpdate
                                      </Script>).Value.Trim()
                    ' The parameters are added after GetNextJournalNo so that they carry the new
                    ' key.
                    AddInsertParameters(cm)
                    ' The same InsertUpdate procedure as DataPortal_Update is used, so only the
                    ' fresh key makes this call an insert.
                    cm.ExecuteNonQuery()
                End Using

            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes the result into the object's own key fields rather than returning it.
    ''' </summary>
    Private Sub GetNextJournalNo(ByVal cn As SqlConnection)
        ' MAX covers the whole table of the current business entity, across every site.
        Dim sqlText As String = (<Script>
                                     SELECT MAX(JRNAL_NO) FROM velvatix_HR_PAYROLL<%= velvatixContext.CurrentBECode %>
                                </Script>).Value.Trim()
        Dim res As Object
        ' The scalar query runs on the connection passed in, which is the one DataPortal_Insert
        ' holds under its lock.
        Using cm As SqlCommand = cn.CreateSQLCommand
            cm.CommandText = sqlText
            res = cm.ExecuteScalar()
            ' When the table is empty, MAX returns null and DNz supplies 0, so the first journal
            ' is 1. With journals up to 57, the next is 58.
            _jrnalNo = CInt(DNz(res, 0)) + 1
            ' Each insert through the data portal starts a new journal holding a single line.
            ' Lines saved through EPRList keep the key they already carry, because ExecuteInsert
            ' does not renumber.
            _jrnalLine = 1
        End Using

    End Sub

    ''' <summary>
    ''' The key is not changed on update, so the row keeps its journal number and line.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()

        ' This runs with no SyncLock, because the key is not recalculated.
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand

                ' It runs the same InsertUpdate procedure as DataPortal_Insert but with the key
                ' already held, so the row is written back under its loaded journal number and
                ' line.
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = (<Script>
                                  velvatix_EPR<%= velvatixContext.CurrentBECode() %>_InsertUpdate
                              </Script>).Value.Trim()

                AddInsertParameters(cm)

                ' The affected row count is not checked, so a key with no row gives no error here.
                cm.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by the object's current key.
        DataPortal_Delete(New Criteria(_jrnalNo, _jrnalLine))
    End Sub

    ''' <summary>
    ''' DataPortal_DeleteSelf and DeleteEPR both use this. The key comes from Criteria.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        ' This uses the data portal's shared connection, not an EPRList connection as DeleteSelf
        ' does.
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' Matches on journal number and line only, whatever the SITE.
                cm.CommandText = (<SqlText>
                                      DELETE velvatix_HR_PAYROLL<%= velvatixContext.CurrentBECode %> WHERE JRNAL_NO = <%= criteria._jrnalNo %> AND JRNAL_LINE = <%= criteria._jrnalLine %>
                                  </SqlText>).Value.Trim()
                ' No check is made for a posted or locked line before the row is deleted.
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' CSLA calls this after every data portal operation on this type: fetch, create, insert,
    ''' update and delete.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' The cached EPRInfoList is cleared only when the data portal call runs on the server
        ' side.
        If ApplicationContext.ExecutionLocation = _
            ApplicationContext.ExecutionLocations.Server Then
            EPRInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Reports whether a row exists for the "journal:line" ID, as built by GetIdValue.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        ' This uses the same split as GetBO and CompareTo, so an ID without a colon has no second
        ' part.
        Dim IDParts = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        ' ID uses the "journal:line" form from GetIdValue.
        Return KeyDuplicated(IDParts(0).Value.Trim.ToInteger, IDParts(1).Value.Trim.ToInteger)
    End Function

    ''' <summary>
    ''' This is a count query against the current business entity's table, with no site filter.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pJrnalNo As Integer, ByVal pJrnalLine As Integer) _
    As Boolean
        ' Both keys are integers, so they go into the SQL text as digits only.
        Dim sqlText As String = (<SqlText>
                                     SELECT COUNT(*) FROM velvatix_HR_PAYROLL<%= velvatixContext.CurrentBECode() %> WHERE JRNAL_NO=<%= pJrnalNo %> And JRNAL_LINE = <%= pJrnalLine %>
                                </SqlText>).Value.Trim()
        ' True when at least one row has this key.
        Return SQLCommander.GetScalarInteger(sqlText) > 0

    End Function

#End Region

#Region " IpbsBaseBO implementation "
    ''' <summary>
    ''' This is the IGenPartObject clone hook. It returns a new, unsaved copy with no poster.
    ''' </summary>
    Public Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
        ' newId is not used; the clone gets its key on insert.
        Return CloneEPR(newId)
    End Function


#End Region

#Region " IGenpartobject implementation "

    ''' <summary>
    ''' Forwards to GetBO, so the ID must be "journal:line" text.
    ''' </summary>
    Public Function getBO1(id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    
#End Region

#Region " Interface implementables "

    ''' <summary>
    ''' The standard commands come first, in their own order, so the extra entries always end the
    ''' list.
    ''' </summary>
    Function myCommands() As String() Implements IGenPartObject.myCommands
        ' The list is the standard reference commands, then a separator, then Approve.
        Dim retval = velvatix.Helper.Action.StandardReferenceCommands.ToList
        retval.Add("Seperator")
        retval.Add("Approve")
        ' A new array is built on each call, so callers may change it without affecting later
        ' calls.
        Return retval.ToArray()
    End Function

    ''' <summary>
    ''' Returns the full type name including the namespace. myName shortens the same text with Leaf.
    ''' </summary>
    Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(EPR).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
        ' Leaf trims the full type name, and Get_DOL_Reference and Get_TransType use the same leaf
        ' name.
        Return GetType(EPR).ToString.Leaf
    End Function

    ''' <summary>
    ''' This reads the whole EPRInfoList and filters it in memory by employee code.
    ''' </summary>
    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        ' Lists every payroll line of the same employee.
        Return EPRInfoList.GetEPRInfoList().Where(Function(info) info.EmplCode = _emplCode).ToList
    End Function

#End Region

#Region " Get_DOL_Reference "
    ''' <summary>
    ''' Builds the document link reference from the type's leaf name and the transaction reference.
    ''' </summary>
    Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
        ' For reference "R1" this gives the leaf type name, then "#R1". An empty reference leaves
        ' just the name and the "#".
        Return String.Format("{0}#{1}", GetType(EPR).ToString.Leaf(), _treference)
    End Function
#End Region

#Region " Get_TransType"
    ''' <summary>
    ''' The transaction type is the same leaf name that starts Get_DOL_Reference.
    ''' </summary>
    Function Get_TransType() As String Implements IDocLink.Get_TransType
        Return GetType(EPR).ToString.Leaf()
    End Function
#End Region

#Region " ILockable members"
    ''' <summary>
    ''' Approve differs from Post in that it keeps the old notes behind the message instead of
    ''' replacing them.
    ''' </summary>
    Public Sub Approve(ByVal msg As String)
        ' Approving a locked line does nothing, so the first approver and date are kept.
        If isLocked() Then Exit Sub
        ' Setting the poster is what locks the line, and later calls to Approve then return early.
        _postedBy = velvatixContext.CurrentUserCode
        _postedDate.Date = Today
        ' The message goes in front of the existing notes: msg "OK" and notes "late" give
        ' "OK,late".
        _extDesc1 = String.Format("{0},{1}", msg, _extDesc1)
        ' As in Post, the event on EntryBy is what marks the object dirty.
        PropertyHasChanged("EntryBy")
    End Sub

    ''' <summary>
    ''' Reverses Approve or Post by clearing the poster. It records who unapproved the line in the
    ''' notes.
    ''' </summary>
    Public Sub UnApprove()
        ' Only a locked line is changed, so on an unlocked line the notes and dates stay as they
        ' are.
        If Not isLocked() Then Exit Sub
        ' Clearing the poster unlocks the line. The posted date is set to today rather than
        ' cleared.
        _postedBy = String.Empty
        ' After this call the posted date keeps a value even though the line is no longer locked.
        _postedDate.Date = Today
        ' For example, user "U1" and notes "late" give "Unapproved by U1,late".
        _extDesc1 = String.Format("Unapproved by {0},{1}", velvatixContext.CurrentUserCode, _extDesc1)
        ' The change event marks the line dirty, so the cleared poster is written on the next
        ' save.
        PropertyHasChanged("EntryBy")
    End Sub

    ''' <summary>
    ''' Approve, UnApprove, LockingMessage and LQ_PropertyChanged all rely on this test.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        ' Any non-empty poster locks the line, including "N/A".
        Return Not String.IsNullOrEmpty(_postedBy)
    End Function

    ''' <summary>
    ''' Always False, because no related object's lock is consulted.
    ''' </summary>
    Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return False
    End Function

    ''' <summary>
    ''' Returns the poster code as it stands, which is empty while the line is unlocked.
    ''' </summary>
    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        Return _postedBy
    End Function

    ''' <summary>
    ''' Returns an empty message while the line has no poster.
    ''' </summary>
    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        If String.IsNullOrEmpty(_postedBy) Then
            Return String.Empty
        End If
        ' The poster code is put into the localised text found under that resource key.
        Return String.Format(ResStr("Transaction has been locked by {0}."), _postedBy)
    End Function

    ''' <summary>
    ''' The result is the opposite of isLocked for the same poster value.
    ''' </summary>
    Public Function LockMe() As Boolean Implements ILockable.LockMe
        ' True only while the line has no poster.
        Return String.IsNullOrEmpty(_postedBy)
    End Function

    ''' <summary>
    ''' Always False, matching isLockedsomeWhereInFamily.
    ''' </summary>
    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        Return False
    End Function

    ''' <summary>
    ''' The parameters fit a PropertyChanged handler. The body can roll back edits and set a poster.
    ''' </summary>
    Private Sub LQ_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' New lines are never touched by this handler.
        If Me.IsNew Then
            Return
        End If
        ' Both conditions must hold: the line has unsaved changes and no poster yet.
        If IsDirty AndAlso Not isLocked() Then
            If Not LockMe() Then
                ' CancelEdit undoes changes back to the last BeginEdit, and this happens before
                ' the poster is set.
                Me.CancelEdit()
                ' "N/A" counts as a non-empty poster, so the line reads as locked afterwards and
                ' LockingMessage names "N/A".
                _postedBy = "N/A"
            End If
        End If
    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Serializable because criteria travel through the data portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        ''' <summary>
        ''' These are public fields so the data portal methods can read the key directly from the
        ''' criteria.
        ''' </summary>
        Public _jrnalNo As Integer
        Public _jrnalLine As Integer

        ''' <summary>
        ''' The arguments are stored as given, and NewEPR passes 0 and 0 for a line that has not yet
        ''' been numbered.
        ''' </summary>
        Public Sub New(ByVal pJrnalNo As Integer, ByVal pJrnalLine As Integer)
            _jrnalNo = pJrnalNo
            _jrnalLine = pJrnalLine
        End Sub
    End Class

#End Region

End Class

End Namespace
