Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.Context
Imports velvatix.BO.DAO
Imports velvatix.Helper.Enumerations

Imports System.Security.Permissions
Imports System.Security

Imports System.Data.Linq

Namespace TM

    ''' <summary>
    ''' This class holds one template line keyed by TmdCode and TmlCode. It is stored as one XML row
    ''' in velvatix_RFMSC under table name bcj for the current database code.
    ''' </summary>
    <Serializable()> _
    Public Class TML
        Inherits Csla.BusinessBase(Of TML)
        Implements IGenPartObject, IComparable

#Region " Business Methods "

        ''' <summary>
        ''' This compares the line with any object whose ToString has the "TmdCode:TmlCode" form
        ''' produced by GetIdValue.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

            ' The two codes parsed from the argument are compared with this object's own key
            ' fields. Nothing in the argument object is read except its ToString text.
            Dim sTmdCode As String
            Dim sTmlCode As String

            Dim _ID As String = IDObject.ToString

            ' The pattern matches the text before the first colon and the text after each colon.
            ' For example, "AB:01" gives "AB" and "01". An argument with no colon gives only one
            ' match, so repcol(1) throws. With more colons, only the first two segments are used.
            ' A Nothing argument fails at ToString.
            Dim repcol As MatchCollection = Regex.Matches(_ID, "(?<=[\:])[^\:]*|^[^\:]*")
            ' Trimming here pairs with the Trim on the fields below, so " AB : 01 " compares equal
            ' to a line keyed "AB" and "01".
            sTmdCode = repcol(0).Value.Trim
            ' For "AB:" the lookbehind alternative still matches an empty string after the colon,
            ' so sTmlCode becomes empty and no exception is thrown. For "AB:01:X" this is "01".
            sTmlCode = repcol(1).Value.Trim

            ' Both sides are trimmed. Ordering is by TmdCode first, then TmlCode, using VB string
            ' comparison under the file's Option Compare setting.
            If _tmdCode.Trim < sTmdCode Then Return -1
            ' The TmdCode tests decide the order whenever the two codes differ, so "AA:99" sorts
            ' before "AB:01" even though its TmlCode is larger.
            If _tmdCode.Trim > sTmdCode Then Return 1
            If _tmlCode.Trim < sTmlCode Then Return -1
            ' Example: a line keyed "AB","02" compared with "AB:01" gets past both TmdCode tests,
            ' fails the TmlCode less-than test and returns 1 here.
            If _tmlCode.Trim > sTmlCode Then Return 1
            ' Zero means both trimmed codes match. Two lines whose stored codes differ only by
            ' surrounding spaces also return zero.
            Return 0
        End Function

        ' Another way to create composite business object. 
        ' Here we do not need the list of attributed as key of the BO
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' This is used as the table name in velvatix_RFMSC, the XML root element name and the
        ''' resource key in messages.
        ''' </summary>
        Private Const bcj As String = "TML"
        ''' <summary>
        ''' This is the first key part and has no setter. It is set by DataPortal_Create,
        ''' DataPortal_Fetch or the clone methods, and trimmed when the ID is built.
        ''' </summary>
        Private _tmdCode As String = String.Empty
        ''' <summary>
        ''' This is the second key part and is handled the same way. Together with _tmdCode it forms
        ''' the keyFields string that addresses the stored row.
        ''' </summary>
        Private _tmlCode As String = String.Empty

        #Region "Properties"
        ''' <summary>
        ''' Every value, including amounts and dates, is held and stored as text. This class does no
        ''' parsing or range checking on them.
        ''' </summary>
        Private _period As String = String.Empty
        Private _transDate As String = String.Empty
        Private _treference As String = String.Empty
        Private _dueDate As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _convCode As String = String.Empty
        Private _otherAmt As String = String.Empty
        Private _amount As String = String.Empty
        Private _dC As String = String.Empty
        Private _accntCode As String = String.Empty
        Private _assetCode As String = String.Empty
        Private _assetInd As String = String.Empty
        Private _assetSub As String = String.Empty
        ''' <summary>
        ''' There are ten analysis fields numbered 0 to 9. Each has its own property and its own XML
        ''' element named after the field.
        ''' </summary>
        Private _analT0 As String = String.Empty
        Private _analT1 As String = String.Empty
        Private _analT2 As String = String.Empty
        Private _analT3 As String = String.Empty
        Private _analT4 As String = String.Empty
        Private _analT5 As String = String.Empty
        Private _analT6 As String = String.Empty
        Private _analT7 As String = String.Empty
        Private _analT8 As String = String.Empty
        Private _analT9 As String = String.Empty
        Private _jrnalType As String = String.Empty
        Private _jrnalSrce As String = String.Empty
        ''' <summary>
        ''' The default is "Y", so new lines read Shrink as True.
        ''' </summary>
        Private _shrink As String = "Y"
        Private _ratio As String = String.Empty
        Private _ratioFilter As String = String.Empty
        Private _sourceCondition As String = String.Empty
        Private _importKey As String = String.Empty
        Private _reportAmt As String = String.Empty
        Private _memoAmt As String = String.Empty
        ''' <summary>
        ''' The fetch reads this one element with a fallback, so a row without it still loads every
        ''' other field.
        ''' </summary>
        Private _vchrNum As String = String.Empty
        ''' <summary>
        ''' The extended description and date fields are numbered 0 to 4, while the document number
        ''' fields below are numbered 1 to 4.
        ''' </summary>
        Private _extDesc0 As String = String.Empty
        Private _extDesc1 As String = String.Empty
        Private _extDesc2 As String = String.Empty
        Private _extDesc3 As String = String.Empty
        Private _extDesc4 As String = String.Empty
        Private _extDate0 As String = String.Empty
        Private _extDate1 As String = String.Empty
        Private _extDate2 As String = String.Empty
        Private _extDate3 As String = String.Empty
        Private _extDate4 As String = String.Empty
        ''' <summary>
        ''' Prefixes 1 to 4 pair with _docNumber1 to _docNumber4. DataPortal_Insert writes each
        ''' prefix element just before its number.
        ''' </summary>
        Private _docNumPref1 As String = String.Empty
        Private _docNumPref2 As String = String.Empty
        Private _docNumPref3 As String = String.Empty
        Private _docNumPref4 As String = String.Empty
        Private _docNumber1 As String = String.Empty
        Private _docNumber2 As String = String.Empty
        Private _docNumber3 As String = String.Empty
        Private _docNumber4 As String = String.Empty
        Private _cv4Amt As String = String.Empty
        Private _cv5Amt As String = String.Empty

#End Region

#Region " Properties "

        ''' <summary>
        ''' The attribute marks this as a primary key field that is not an identity, for
        ''' data-binding tools. With no setter, the key changes only through creation, fetch or
        ''' cloning.
        ''' </summary>
        <DataObjectFieldAttribute(True, False)> _
        Public ReadOnly Property TmdCode() As String
            Get
                Return _tmdCode
            End Get
        End Property

        ''' <summary>
        ''' The second half of the key has the same attribute, so tools see a two-part key.
        ''' </summary>
        <DataObjectFieldAttribute(True, False)> _
        Public ReadOnly Property TmlCode() As String
            Get
                Return _tmlCode
            End Get
        End Property

        ''' <summary>
        ''' Period, like TransDate, DueDate and the ExtDate fields, is free text. No date or period
        ''' format is checked here or in the validation rules.
        ''' </summary>
        Public Property Period() As String
            Get
                Return _period
            End Get
            Set(ByVal value As String)
                ' The property name string must match exactly, because authorization rules are
                ' looked up by this text.
                CanWriteProperty("Period", True)
                ' Every string setter follows this pattern. Nothing becomes an empty string, so
                ' the field is never null and Equals is safe. Assigning the current value does not
                ' mark the object dirty. CanWriteProperty with True throws when the user may not
                ' write the property.
                If value Is Nothing Then value = String.Empty
                ' String.Equals is an ordinal, case-sensitive comparison, so changing "abc" to
                ' "ABC" counts as a change and marks the object dirty.
                If Not _period.Equals(value) Then
                    _period = value
                    ' PropertyHasChanged marks the object dirty, rechecks any rules registered
                    ' under this name and raises the change notification that bound controls
                    ' listen for.
                    PropertyHasChanged("Period")
                End If
            End Set
        End Property

        Public Property TransDate() As String
            Get
                Return _transDate
            End Get
            Set(ByVal value As String)
                CanWriteProperty("TransDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _transDate.Equals(value) Then
                    _transDate = value
                    PropertyHasChanged("TransDate")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Treference is stored under the element name _treference and is trimmed on every fetch
        ''' like the other values.
        ''' </summary>
        Public Property Treference() As String
            Get
                Return _treference
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Treference", True)
                If value Is Nothing Then value = String.Empty
                If Not _treference.Equals(value) Then
                    _treference = value
                    PropertyHasChanged("Treference")
                End If
            End Set
        End Property

        Public Property DueDate() As String
            Get
                Return _dueDate
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DueDate", True)
                If value Is Nothing Then value = String.Empty
                If Not _dueDate.Equals(value) Then
                    _dueDate = value
                    PropertyHasChanged("DueDate")
                End If
            End Set
        End Property

        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Descriptn", True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged("Descriptn")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ConvCode is accepted as any text. No lookup against another table is made here.
        ''' </summary>
        Public Property ConvCode() As String
            Get
                Return _convCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ConvCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _convCode.Equals(value) Then
                    _convCode = value
                    PropertyHasChanged("ConvCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Amount fields accept any text, such as "12.50" or "abc", because no numeric rule is
        ''' registered in AddBusinessRules.
        ''' </summary>
        Public Property OtherAmt() As String
            Get
                Return _otherAmt
            End Get
            Set(ByVal value As String)
                CanWriteProperty("OtherAmt", True)
                If value Is Nothing Then value = String.Empty
                If Not _otherAmt.Equals(value) Then
                    _otherAmt = value
                    PropertyHasChanged("OtherAmt")
                End If
            End Set
        End Property

        Public Property Amount() As String
            Get
                Return _amount
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Amount", True)
                If value Is Nothing Then value = String.Empty
                If Not _amount.Equals(value) Then
                    _amount = value
                    PropertyHasChanged("Amount")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The property is named Dc while the field and XML element use _dC. The property name is
        ''' what CanWriteProperty and PropertyHasChanged receive.
        ''' </summary>
        Public Property Dc() As String
            Get
                Return _dC
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Dc", True)
                If value Is Nothing Then value = String.Empty
                If Not _dC.Equals(value) Then
                    _dC = value
                    PropertyHasChanged("Dc")
                End If
            End Set
        End Property

        ''' <summary>
        ''' AccntCode is held as text and never validated here, so an empty value saves without a
        ''' broken rule.
        ''' </summary>
        Public Property AccntCode() As String
            Get
                Return _accntCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AccntCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _accntCode.Equals(value) Then
                    _accntCode = value
                    PropertyHasChanged("AccntCode")
                End If
            End Set
        End Property

        Public Property AssetCode() As String
            Get
                Return _assetCode
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AssetCode", True)
                If value Is Nothing Then value = String.Empty
                If Not _assetCode.Equals(value) Then
                    _assetCode = value
                    PropertyHasChanged("AssetCode")
                End If
            End Set
        End Property

        Public Property AssetInd() As String
            Get
                Return _assetInd
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AssetInd", True)
                If value Is Nothing Then value = String.Empty
                If Not _assetInd.Equals(value) Then
                    _assetInd = value
                    PropertyHasChanged("AssetInd")
                End If
            End Set
        End Property

        Public Property AssetSub() As String
            Get
                Return _assetSub
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AssetSub", True)
                If value Is Nothing Then value = String.Empty
                If Not _assetSub.Equals(value) Then
                    _assetSub = value
                    PropertyHasChanged("AssetSub")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each AnalT property from 0 to 9 follows the common setter pattern with its own name
        ''' string for the write check and change notification.
        ''' </summary>
        Public Property AnalT0() As String
            Get
                Return _analT0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT0", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT0.Equals(value) Then
                    _analT0 = value
                    PropertyHasChanged("AnalT0")
                End If
            End Set
        End Property

        Public Property AnalT1() As String
            Get
                Return _analT1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT1", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT1.Equals(value) Then
                    _analT1 = value
                    PropertyHasChanged("AnalT1")
                End If
            End Set
        End Property

        Public Property AnalT2() As String
            Get
                Return _analT2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT2", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT2.Equals(value) Then
                    _analT2 = value
                    PropertyHasChanged("AnalT2")
                End If
            End Set
        End Property

        Public Property AnalT3() As String
            Get
                Return _analT3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT3", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT3.Equals(value) Then
                    _analT3 = value
                    PropertyHasChanged("AnalT3")
                End If
            End Set
        End Property

        Public Property AnalT4() As String
            Get
                Return _analT4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT4", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT4.Equals(value) Then
                    _analT4 = value
                    PropertyHasChanged("AnalT4")
                End If
            End Set
        End Property

        Public Property AnalT5() As String
            Get
                Return _analT5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT5", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT5.Equals(value) Then
                    _analT5 = value
                    PropertyHasChanged("AnalT5")
                End If
            End Set
        End Property

        Public Property AnalT6() As String
            Get
                Return _analT6
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT6", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT6.Equals(value) Then
                    _analT6 = value
                    PropertyHasChanged("AnalT6")
                End If
            End Set
        End Property

        Public Property AnalT7() As String
            Get
                Return _analT7
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT7", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT7.Equals(value) Then
                    _analT7 = value
                    PropertyHasChanged("AnalT7")
                End If
            End Set
        End Property

        Public Property AnalT8() As String
            Get
                Return _analT8
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT8", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT8.Equals(value) Then
                    _analT8 = value
                    PropertyHasChanged("AnalT8")
                End If
            End Set
        End Property

        Public Property AnalT9() As String
            Get
                Return _analT9
            End Get
            Set(ByVal value As String)
                CanWriteProperty("AnalT9", True)
                If value Is Nothing Then value = String.Empty
                If Not _analT9.Equals(value) Then
                    _analT9 = value
                    PropertyHasChanged("AnalT9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' JrnalType and JrnalSrce are stored as free text next to each other in the XML.
        ''' </summary>
        Public Property JrnalType() As String
            Get
                Return _jrnalType
            End Get
            Set(ByVal value As String)
                CanWriteProperty("JrnalType", True)
                If value Is Nothing Then value = String.Empty
                If Not _jrnalType.Equals(value) Then
                    _jrnalType = value
                    PropertyHasChanged("JrnalType")
                End If
            End Set
        End Property

        Public Property JrnalSrce() As String
            Get
                Return _jrnalSrce
            End Get
            Set(ByVal value As String)
                CanWriteProperty("JrnalSrce", True)
                If value Is Nothing Then value = String.Empty
                If Not _jrnalSrce.Equals(value) Then
                    _jrnalSrce = value
                    PropertyHasChanged("JrnalSrce")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The value is persisted as "Y" or "N" text, and only an exact "Y" reads as True.
        ''' </summary>
        Public Property Shrink() As Boolean
            Get
                ' Equals is case-sensitive, so a stored "y" reads as False. Fetched values are
                ' trimmed first, so a stored " Y " still reads as True.
                Return _shrink.Equals("Y")
            End Get
            Set(ByVal value As Boolean)
                ' The test goes through the getter, so with _shrink holding "y", setting False
                ' changes nothing and the text stays "y", while setting True writes "Y" and marks
                ' the object dirty. This setter makes no CanWriteProperty call.
                If Not Shrink.Equals(value) Then
                    ' After any real change the field holds exactly "Y" or "N".
                    _shrink = If(value, "Y", "N")
                    PropertyHasChanged("Shrink")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Ratio and RatioFilter are stored as free text like every other value. Nothing in this
        ''' class evaluates them as numbers or filters.
        ''' </summary>
        Public Property Ratio() As String
            Get
                Return _ratio
            End Get
            Set(ByVal value As String)
                CanWriteProperty("Ratio", True)
                If value Is Nothing Then value = String.Empty
                If Not _ratio.Equals(value) Then
                    _ratio = value
                    PropertyHasChanged("Ratio")
                End If
            End Set
        End Property

        Public Property RatioFilter() As String
            Get
                Return _ratioFilter
            End Get
            Set(ByVal value As String)
                CanWriteProperty("RatioFilter", True)
                If value Is Nothing Then value = String.Empty
                If Not _ratioFilter.Equals(value) Then
                    _ratioFilter = value
                    PropertyHasChanged("RatioFilter")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This setter makes no CanWriteProperty call, so the write check used by most properties
        ''' does not run for SourceCondition.
        ''' </summary>
        Public Property SourceCondition() As String
            Get
                Return _sourceCondition
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _sourceCondition.Equals(value) Then
                    _sourceCondition = value
                    PropertyHasChanged("SourceCondition")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ImportKey is a plain value field. It plays no part in keyFields, GetIdValue or
        ''' CompareTo.
        ''' </summary>
        Public Property ImportKey() As String
            Get
                Return _importKey
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ImportKey", True)
                If value Is Nothing Then value = String.Empty
                If Not _importKey.Equals(value) Then
                    _importKey = value
                    PropertyHasChanged("ImportKey")
                End If
            End Set
        End Property

        Public Property ReportAmt() As String
            Get
                Return _reportAmt
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ReportAmt", True)
                If value Is Nothing Then value = String.Empty
                If Not _reportAmt.Equals(value) Then
                    _reportAmt = value
                    PropertyHasChanged("ReportAmt")
                End If
            End Set
        End Property

        Public Property MemoAmt() As String
            Get
                Return _memoAmt
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MemoAmt", True)
                If value Is Nothing Then value = String.Empty
                If Not _memoAmt.Equals(value) Then
                    _memoAmt = value
                    PropertyHasChanged("MemoAmt")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Like SourceCondition, this setter makes no CanWriteProperty call.
        ''' </summary>
        Public Property VchrNum() As String
            Get
                Return _vchrNum
            End Get
            Set(value As String)
                If value Is Nothing Then value = String.Empty
                If Not _vchrNum.Equals(value) Then
                    _vchrNum = value
                    PropertyHasChanged("VchrNum")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ExtDesc0 to ExtDesc4 follow the common pattern, each with its own write check.
        ''' </summary>
        Public Property ExtDesc0() As String
            Get
                Return _extDesc0
            End Get
            Set(ByVal value As String)
                CanWriteProperty("ExtDesc0", True)
                If value Is Nothing Then value = String.Empty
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
                CanWriteProperty("ExtDesc1", True)
                If value Is Nothing Then value = String.Empty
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
                CanWriteProperty("ExtDesc2", True)
                If value Is Nothing Then value = String.Empty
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
                CanWriteProperty("ExtDesc3", True)
                If value Is Nothing Then value = String.Empty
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
                CanWriteProperty("ExtDesc4", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDesc4.Equals(value) Then
                    _extDesc4 = value
                    PropertyHasChanged("ExtDesc4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike ExtDate1 to ExtDate4, this setter makes no CanWriteProperty call.
        ''' </summary>
        Public Property ExtDate0() As String
            Get
                Return _extDate0
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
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
                CanWriteProperty("ExtDate1", True)
                If value Is Nothing Then value = String.Empty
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
                CanWriteProperty("ExtDate2", True)
                If value Is Nothing Then value = String.Empty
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
                CanWriteProperty("ExtDate3", True)
                If value Is Nothing Then value = String.Empty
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
                CanWriteProperty("ExtDate4", True)
                If value Is Nothing Then value = String.Empty
                If Not _extDate4.Equals(value) Then
                    _extDate4 = value
                    PropertyHasChanged("ExtDate4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' DocNumPref1 to DocNumPref4 each carry their own write check and change notification.
        ''' </summary>
        Public Property DocNumPref1() As String
            Get
                Return _docNumPref1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("DocNumPref1", True)
                If value Is Nothing Then value = String.Empty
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
                If value Is Nothing Then value = String.Empty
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
                If value Is Nothing Then value = String.Empty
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
                If value Is Nothing Then value = String.Empty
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
                If value Is Nothing Then value = String.Empty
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
                If value Is Nothing Then value = String.Empty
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
                If value Is Nothing Then value = String.Empty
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
                If value Is Nothing Then value = String.Empty
                If Not _docNumber4.Equals(value) Then
                    _docNumber4 = value
                    PropertyHasChanged("DocNumber4")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Cv4Amt and Cv5Amt setters make no CanWriteProperty call.
        ''' </summary>
        Public Property Cv4Amt() As String
            Get
                Return _cv4Amt
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cv4Amt.Equals(value) Then
                    _cv4Amt = value
                    PropertyHasChanged("Cv4Amt")
                End If
            End Set
        End Property

        Public Property Cv5Amt() As String
            Get
                Return _cv5Amt
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cv5Amt.Equals(value) Then
                    _cv5Amt = value
                    PropertyHasChanged("Cv5Amt")
                End If
            End Set
        End Property

    #End Region

#End Region

#Region " Common Code "

        ''' <summary>
        ''' NewBO, GetBO, CloneTML, CloneBO and CompareTo all split this "TmdCode:TmlCode" form on
        ''' colons. Neither code may contain a colon, and spaces around each part are dropped on
        ''' both sides.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            ' Example: keys " AB" and "01 " give "AB:01". GetBO then parses "AB:01" back into "AB"
            ' and "01", so the ID round-trips as long as neither code contains a colon.
            Return String.Format("{0}:{1}", _tmdCode.Trim, _tmlCode.Trim)
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' The rules are keyed by property name. TmdCode and TmlCode have no setters that call
        ''' PropertyHasChanged, so these rules are evaluated when all rules are checked, as
        ''' DataPortal_Create and CloneTML do.
        ''' </summary>
        Private Overloads Sub AddSharedCommonRules()
            ' Both keys are required. The trailing 0 is the rule priority.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "TmdCode", 0)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "TmlCode", 0)
        End Sub
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' _DTB is taken from the current context when the object is built and travels with it
        ''' through the data portal. Fetch, save and delete therefore use the database code of the
        ''' creating side.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
            _DTB = velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' This returns an object with empty keys and default values, without a duplicate check, a
        ''' data portal call or a rule check.
        ''' </summary>
        Public Shared Function BlankTML() As TML
            ' The object comes only from the private constructor, so its rules have not been
            ' checked, and the empty keys are not yet reported as broken.
            Return New TML
        End Function

        ''' <summary>
        ''' The table is checked through KeyDuplicated, then a local DataPortal_Create copies the
        ''' codes and checks the rules. Nothing is written until Save.
        ''' </summary>
        Public Shared Function NewTML(ByVal pTmdCode As String, ByVal pTmlCode As String) As TML
            ' This check reads the table directly, not the cached list used by Exists. An existing
            ' key is reported as a SecurityException with the NOACCESS message rather than as a
            ' validation error.
            If KeyDuplicated(pTmdCode, pTmlCode) Then
                ' The message is the NOACCESS resource formatted with the resource text for bcj,
                ' so it names the kind of object but not the duplicated key.
                Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(bcj)))
            End If
            ' The codes travel in Criteria exactly as given. Trimming happens only in the
            ' factories that parse an ID.
            Return Csla.DataPortal.Create(Of TML)(New Criteria(pTmdCode, pTmlCode))
        End Function

        ''' <summary>
        ''' Example: NewBO("AB : 01") parses to "AB" and "01" and then behaves exactly like
        ''' NewTML("AB", "01"), including the duplicate check.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As TML
            Dim sTmdCode As String
            Dim sTmlCode As String

            ' A Nothing ID makes Regex.Matches throw ArgumentNullException before any data access.
            Dim _ID As String = ID

            Dim repcol As MatchCollection = Regex.Matches(_ID, "(?<=[\:])[^\:]*|^[^\:]*")
            sTmdCode = repcol(0).Value.Trim
            ' An ID without a colon yields one match, so the indexer throws
            ' ArgumentOutOfRangeException here.
            sTmlCode = repcol(1).Value.Trim

            Return NewTML(sTmdCode, sTmlCode)
        End Function

        ''' <summary>
        ''' The fetch raises no error for a missing row, so the result alone does not show whether
        ''' the key exists. A returned object with empty keys is the sign that no row matched.
        ''' </summary>
        Public Shared Function GetTML(ByVal pTmdCode As String, ByVal pTmlCode As String) As TML
            Return Csla.DataPortal.Fetch(Of TML)(New Criteria(pTmdCode, pTmlCode))
        End Function

        ''' <summary>
        ''' The ID is parsed as in NewBO and then fetched, so GetBO("AB:01") returns GetTML("AB",
        ''' "01").
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As TML
            Dim sTmdCode As String
            Dim sTmlCode As String

            Dim _ID As String = ID

            Dim repcol As MatchCollection = Regex.Matches(_ID, "(?<=[\:])[^\:]*|^[^\:]*")
            sTmdCode = repcol(0).Value.Trim
            sTmlCode = repcol(1).Value.Trim

            Return GetTML(sTmdCode, sTmlCode)
        End Function

        ''' <summary>
        ''' The data portal runs DataPortal_Delete with the codes as given, without loading the
        ''' object first. Nothing in this method clears TMLInfoList; only
        ''' DataPortal_OnDataPortalInvokeComplete does, and only when ExecutionLocation is Server.
        ''' </summary>
        Public Shared Sub DeleteTML(ByVal pTmdCode As String, ByVal pTmlCode As String)
            Csla.DataPortal.Delete(New Criteria(pTmdCode, pTmlCode))
        End Sub


        ''' <summary>
        ''' Saving an unchanged object raises an error instead of returning the same object. An
        ''' invalid object is refused before any data access.
        ''' </summary>
        Public Overrides Function Save() As TML
            ' An unchanged fetched line fails here, before validity is tested.
            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            ' IsSavable is false when a rule is broken, such as an empty key. Dirtiness has
            ' already been tested, so the INVALID message covers that case.
            If Not IsSavable Then
                Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(bcj)))
            End If
            ' The base Save refuses an object that is still being edited, so the current edit
            ' level is committed first.
            ApplyEdit()
            ' The cache is cleared before the base save runs, so the cached list is dropped even
            ' if the save then fails.
            TMLInfoList.InvalidateCache()
            ' The base Save sends the object through the data portal and returns the saved
            ' instance, which can be a different object, so callers must keep the return value.
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' The ID is parsed as in GetBO, then the two-code overload runs with the trimmed codes.
        ''' </summary>
        Public Function CloneTML(ByVal ID As String) As TML
            Dim sTmdCode As String
            Dim sTmlCode As String

            Dim _ID As String = ID

            Dim repcol As MatchCollection = Regex.Matches(_ID, "(?<=[\:])[^\:]*|^[^\:]*")
            sTmdCode = repcol(0).Value.Trim
            sTmlCode = repcol(1).Value.Trim

            Return CloneTML(sTmdCode, sTmlCode)
        End Function

        ''' <summary>
        ''' The source object is left unchanged. MarkNew makes the copy new, so its Save goes
        ''' through DataPortal_Insert and writes a row addressed by the new keys.
        ''' </summary>
        Public Function CloneTML(ByVal pTmdCode As String, ByVal pTmlCode As String) As TML
            Dim _tml As TML
            ' MyBase.Clone returns a full copy of this object's field values; only the keys are
            ' replaced below.
            _tml = MyBase.Clone
                ' The keys are written to the fields because the properties are read-only. Unlike
                ' NewTML, no KeyDuplicated check is made here. This overload also does not trim
                ' the codes, while the ID overloads do.
                _tml._tmdCode = pTmdCode
                _tml._tmlCode = pTmlCode
                ' MarkNew also marks the copy dirty, so its Save passes the NOTDIRTY check.
                _tml.MarkNew()
                ' The rules are rerun because the StringRequired results carried over from the
                ' source were for the source's own keys.
                _tml.ValidationRules.CheckRules()
                ' ApplyEdit commits any edit level the copy carried over from the source, so the
                ' copy has no pending edit and Save accepts it.
                _tml.ApplyEdit()
            ' The copy is new and dirty but can still be invalid, for example when an empty code
            ' was passed. Its Save then throws the INVALID error.
            Return _tml
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' This runs on the client with no database access. It only sets and validates the keys;
        ''' every other field keeps its initializer.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            ' The codes are copied as given. The ID-based factories have already trimmed them,
            ' while direct NewTML callers have not.
            _tmdCode = criteria._tmdCode
            _tmlCode = criteria._tmlCode
            ' Checking the rules here marks an empty TmdCode or TmlCode as broken at once, so
            ' IsSavable is false before any edit.
            ValidationRules.CheckRules()
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            ' The Using block disposes the context when the fetch ends. The LINQ query runs only
            ' when the For Each starts enumerating it.
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim keyFields As String = String.Empty
                Dim psmpList As IQueryable(Of velvatix_RFMSC)
                Dim sPsmpData As String
                ' Fetch, insert, delete and ExistsCommand all build keyFields with the same two
                ' SetSubData calls. These must stay identical for all four to address the same
                ' row.
                ClassSchema(Of TML).SetSubData("_tmdCode", criteria._tmdCode, keyFields)
                ClassSchema(Of TML).SetSubData("_tmlCode", criteria._tmlCode, keyFields)
                ' Rows are scoped by the database code captured in the constructor, the table name
                ' bcj and the combined key string.
                psmpList = From _TML In ctx.DataContext.velvatix_RFMSCs _
                    Where _TML.VELVATIX_DB = _DTB _
                    AndAlso _TML.VELVATIX_TB = bcj _
                    AndAlso _TML.KEY_FIELDS = keyFields
                ' Only the first matching row is read. If no row matches, the object comes back
                ' with empty keys and the field defaults, with Shrink still "Y", and no error is
                ' raised.
                For Each _psmpRow As velvatix_RFMSC In psmpList
                    ' The keys come from the stored KEY_FIELDS, trimmed only at the end, rather
                    ' than from the criteria.
                    _tmdCode = ClassSchema(Of TML).GetSubData("_tmdCode", _psmpRow.KEY_FIELDS).TrimEnd
                    ' TrimEnd keeps leading spaces, so these keys can differ from the criteria.
                    ' GetIdValue and CompareTo trim both ends again when they use them.
                    _tmlCode = ClassSchema(Of TML).GetSubData("_tmlCode", _psmpRow.KEY_FIELDS).TrimEnd
                    ' PSM_DATA holds the XML built by DataPortal_Insert. If it is malformed,
                    ' XElement.Parse throws and the catch leaves every non-key field at its
                    ' default while the keys stay loaded.
                    sPsmpData = _psmpRow.PSM_DATA
                    Try
                        ' Fields are read by element name, so the order here need not match
                        ' DataPortal_Insert, but every name must. An absent element yields Nothing
                        ' and its .Trim throws. The catch then leaves that field and every later
                        ' one at its default, while the earlier ones stay loaded. _vchrNum, which
                        ' older rows lack, reads as empty.
                        Dim srXElm As XElement = XElement.Parse(sPsmpData)
                                ' Values are trimmed on read but written untrimmed, so leading or
                                ' trailing spaces set through a property do not survive a save and
                                ' a fetch.
                                _period = srXElm.<_period>.Value.Trim
                                ' Each read takes the first child element with that name. An
                                ' element that is present but empty gives an empty string, not
                                ' Nothing.
                                _transDate = srXElm.<_transDate>.Value.Trim
                                _treference = srXElm.<_treference>.Value.Trim
                                _dueDate = srXElm.<_dueDate>.Value.Trim
                                _descriptn = srXElm.<_descriptn>.Value.Trim
                                _convCode = srXElm.<_convCode>.Value.Trim
                                _otherAmt = srXElm.<_otherAmt>.Value.Trim
                                _amount = srXElm.<_amount>.Value.Trim
                                _dC = srXElm.<_dC>.Value.Trim
                                _accntCode = srXElm.<_accntCode>.Value.Trim
                                _assetCode = srXElm.<_assetCode>.Value.Trim
                                _assetInd = srXElm.<_assetInd>.Value.Trim
                                _assetSub = srXElm.<_assetSub>.Value.Trim
                                _analT0 = srXElm.<_analT0>.Value.Trim
                                _analT1 = srXElm.<_analT1>.Value.Trim
                                _analT2 = srXElm.<_analT2>.Value.Trim
                                _analT3 = srXElm.<_analT3>.Value.Trim
                                _analT4 = srXElm.<_analT4>.Value.Trim
                                _analT5 = srXElm.<_analT5>.Value.Trim
                                _analT6 = srXElm.<_analT6>.Value.Trim
                                _analT7 = srXElm.<_analT7>.Value.Trim
                                _analT8 = srXElm.<_analT8>.Value.Trim
                                _analT9 = srXElm.<_analT9>.Value.Trim
                                _jrnalType = srXElm.<_jrnalType>.Value.Trim
                                _jrnalSrce = srXElm.<_jrnalSrce>.Value.Trim
                                _importKey = srXElm.<_importKey>.Value.Trim
                                ' The value is stored as "Y" or "N". Any other stored text makes
                                ' Shrink read False.
                                _shrink = srXElm.<_shrink>.Value.Trim
                                _ratio = srXElm.<_ratio>.Value.Trim
                                _ratioFilter = srXElm.<_ratioFilter>.Value.Trim
                                _sourceCondition = srXElm.<_sourceCondition>.Value.Trim
                                _reportAmt = srXElm.<_reportAmt>.Value.Trim
                                _memoAmt = srXElm.<_memoAmt>.Value.Trim
                                _cv4Amt = srXElm.<_cv4Amt>.Value.Trim
                                _cv5Amt = srXElm.<_cv5Amt>.Value.Trim
                                _extDate0 = srXElm.<_extDate0>.Value.Trim
                                _extDate1 = srXElm.<_extDate1>.Value.Trim
                                _extDate2 = srXElm.<_extDate2>.Value.Trim
                                _extDate3 = srXElm.<_extDate3>.Value.Trim
                                _extDate4 = srXElm.<_extDate4>.Value.Trim
                                _extDesc0 = srXElm.<_extDesc0>.Value.Trim
                                _extDesc1 = srXElm.<_extDesc1>.Value.Trim
                                _extDesc2 = srXElm.<_extDesc2>.Value.Trim
                                _extDesc3 = srXElm.<_extDesc3>.Value.Trim
                                _extDesc4 = srXElm.<_extDesc4>.Value.Trim
                                _docNumPref1 = srXElm.<_docNumPref1>.Value.Trim
                                _docNumPref2 = srXElm.<_docNumPref2>.Value.Trim
                                _docNumPref3 = srXElm.<_docNumPref3>.Value.Trim
                                _docNumPref4 = srXElm.<_docNumPref4>.Value.Trim
                                _docNumber1 = srXElm.<_docNumber1>.Value.Trim
                                _docNumber2 = srXElm.<_docNumber2>.Value.Trim
                                _docNumber3 = srXElm.<_docNumber3>.Value.Trim
                                _docNumber4 = srXElm.<_docNumber4>.Value.Trim
                                ' If substitutes an empty string when the element is absent, so
                                ' this read cannot throw for that reason.
                                _vchrNum = If(srXElm.<_vchrNum>.Value, String.Empty).Trim
                    Catch ex As Exception
                    End Try
                    ' Exit For stops after the first row, so further rows with the same key are
                    ' ignored here, although DataPortal_Delete removes them all.
                    Exit For
                Next
            End Using
        End Sub

        ''' <summary>
        ''' This runs for new objects and, through DataPortal_Update, for existing ones. The stored
        ''' procedure receives the database code captured at construction, not the current context's
        ''' code.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim _xmlData As String
                Dim keyFields As String = String.Empty
                ClassSchema(Of TML).SetSubData("_tmdCode", _tmdCode, keyFields)
                ClassSchema(Of TML).SetSubData("_tmlCode", _tmlCode, keyFields)
                ' The root element is named after bcj. The element names are the private field
                ' names and must stay in step with DataPortal_Fetch.
                Dim _tmlXML As New XElement(bcj)
                ' XElement escapes characters such as < and & in the values, so such text reads
                ' back unchanged apart from the trimming done on fetch.
                _tmlXML.Add(New XElement("_period", _period))
                _tmlXML.Add(New XElement("_transDate", _transDate))
                _tmlXML.Add(New XElement("_treference", _treference))
                _tmlXML.Add(New XElement("_dueDate", _dueDate))
                _tmlXML.Add(New XElement("_descriptn", _descriptn))
                _tmlXML.Add(New XElement("_convCode", _convCode))
                _tmlXML.Add(New XElement("_otherAmt", _otherAmt))
                _tmlXML.Add(New XElement("_amount", _amount))
                _tmlXML.Add(New XElement("_dC", _dC))
                _tmlXML.Add(New XElement("_accntCode", _accntCode))
                _tmlXML.Add(New XElement("_assetCode", _assetCode))
                _tmlXML.Add(New XElement("_assetInd", _assetInd))
                _tmlXML.Add(New XElement("_assetSub", _assetSub))
                _tmlXML.Add(New XElement("_analT0", _analT0))
                _tmlXML.Add(New XElement("_analT1", _analT1))
                _tmlXML.Add(New XElement("_analT2", _analT2))
                _tmlXML.Add(New XElement("_analT3", _analT3))
                _tmlXML.Add(New XElement("_analT4", _analT4))
                _tmlXML.Add(New XElement("_analT5", _analT5))
                _tmlXML.Add(New XElement("_analT6", _analT6))
                _tmlXML.Add(New XElement("_analT7", _analT7))
                _tmlXML.Add(New XElement("_analT8", _analT8))
                _tmlXML.Add(New XElement("_analT9", _analT9))
                _tmlXML.Add(New XElement("_jrnalType", _jrnalType))
                _tmlXML.Add(New XElement("_jrnalSrce", _jrnalSrce))
                _tmlXML.Add(New XElement("_importKey", _importKey))
                ' The field is written as its stored text, not as the Boolean Shrink value.
                _tmlXML.Add(New XElement("_shrink", _shrink))
                _tmlXML.Add(New XElement("_ratio", _ratio))
                _tmlXML.Add(New XElement("_ratioFilter", _ratioFilter))
                _tmlXML.Add(New XElement("_reportAmt", _reportAmt))
                _tmlXML.Add(New XElement("_memoAmt", _memoAmt))
                _tmlXML.Add(New XElement("_cv4Amt", _cv4Amt))
                _tmlXML.Add(New XElement("_cv5Amt", _cv5Amt))
                _tmlXML.Add(New XElement("_extDate0", _extDate0))
                _tmlXML.Add(New XElement("_extDate1", _extDate1))
                _tmlXML.Add(New XElement("_extDate2", _extDate2))
                _tmlXML.Add(New XElement("_extDate3", _extDate3))
                _tmlXML.Add(New XElement("_extDate4", _extDate4))
                _tmlXML.Add(New XElement("_extDesc0", _extDesc0))
                _tmlXML.Add(New XElement("_extDesc1", _extDesc1))
                _tmlXML.Add(New XElement("_extDesc2", _extDesc2))
                _tmlXML.Add(New XElement("_extDesc3", _extDesc3))
                _tmlXML.Add(New XElement("_extDesc4", _extDesc4))
                ' Where _sourceCondition is written makes no difference, because the fetch looks
                ' it up by name.
                _tmlXML.Add(New XElement("_sourceCondition", _sourceCondition))
                _tmlXML.Add(New XElement("_docNumPref1", _docNumPref1))
                _tmlXML.Add(New XElement("_docNumber1", _docNumber1))
                _tmlXML.Add(New XElement("_docNumPref2", _docNumPref2))
                _tmlXML.Add(New XElement("_docNumber2", _docNumber2))
                _tmlXML.Add(New XElement("_docNumPref3", _docNumPref3))
                _tmlXML.Add(New XElement("_docNumber3", _docNumber3))
                _tmlXML.Add(New XElement("_docNumPref4", _docNumPref4))
                _tmlXML.Add(New XElement("_docNumber4", _docNumber4))
                _tmlXML.Add(New XElement("_vchrNum", _vchrNum))
                ' The whole line goes to the table as this single XML string, alongside the
                ' combined key string.
                _xmlData = _tmlXML.ToString
                ' Update or Create Now
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, bcj, keyFields, _tmdCode, Today.ToSunDate, _xmlData)
            End Using
        End Sub

        Protected Overrides Sub DataPortal_Update()
            ' New and existing lines are saved through the same InsertUpdate call in
            ' DataPortal_Insert.
            DataPortal_Insert()
        End Sub

        ''' <summary>
        ''' This runs when a line marked for deletion is saved. Because it reuses DataPortal_Delete,
        ''' every row with the current keys is removed and the other values play no part.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            ' The delete uses the object's current keys.
            DataPortal_Delete(New Criteria(_tmdCode, _tmlCode))
        End Sub

        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                Dim keyFields As String = String.Empty
                Dim psmpList As IQueryable(Of velvatix_RFMSC)
                ClassSchema(Of TML).SetSubData("_tmdCode", criteria._tmdCode, keyFields)
                ClassSchema(Of TML).SetSubData("_tmlCode", criteria._tmlCode, keyFields)
                ' The filter is the same three-part condition as the fetch, so delete and fetch
                ' address the same rows for the same database code.
                psmpList = From _TML In ctx.DataContext.velvatix_RFMSCs _
                    Where _TML.VELVATIX_DB = _DTB _
                    AndAlso _TML.VELVATIX_TB = bcj _
                    AndAlso _TML.KEY_FIELDS = keyFields
                ' Every row matching the key is removed, not just one. Deleting a key that has no
                ' row does nothing.
                ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(psmpList)
                ' DeleteAllOnSubmit enumerates the query, so matching rows are loaded first, and
                ' the deletes are sent when SubmitChanges runs. If it throws, the Using block
                ' still disposes the context and the exception reaches the caller.
                ctx.DataContext.SubmitChanges()
            End Using
        End Sub

        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            ' Save clears the cache on the calling side. This clears it in the server process when
            ' the data portal runs remotely, after any data portal operation on this object.
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
                ' InvalidateCache is a shared call on TMLInfoList, so it affects the cached list
                ' for every caller in that process.
                TMLInfoList.InvalidateCache()
            End If
        End Sub

#End Region

#Region " Exists "

        ''' <summary>
        ''' This answers from the cached TMLInfoList, so it can differ from KeyDuplicated, which
        ''' reads the table, until the cache is invalidated. The found item is discarded.
        ''' </summary>
        Public Shared Function Exists(ByVal ID As String) As Boolean
            Dim _findBO As TMLInfo = Nothing
            ' The ID is passed to ContainsID without parsing, so it must be in the form
            ' TMLInfoList uses for its IDs.
            Return TMLInfoList.ContainsID(ID, _findBO)
        End Function

        ''' <summary>
        ''' This reads the table through ExistsCommand. It is true when at least one row has this
        ''' key under the current database code.
        ''' </summary>
        Public Shared Function KeyDuplicated(ByVal pTmdCode As String, ByVal pTmlCode As String) As Boolean
            ' Execute runs the command through the data portal and returns the executed copy. The
            ' result is read from that returned object, not from the one passed in.
            Dim cmd As ExistsCommand = Csla.DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pTmdCode, pTmlCode))
            ' A row in another database code is not counted, because the command filters by the
            ' code captured when it was built.
            Return cmd.Exists
        End Function

#End Region

#Region " IGenPartObject "

        ''' <summary>
        ''' Example: CloneBO("AB:02") on a line keyed "AB","01" returns an unsaved copy keyed
        ''' "AB","02". The result is typed Object to satisfy IGenPartObject.
        ''' </summary>
        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Dim sTmdCode As String
            Dim sTmlCode As String

            ' newId is used directly, so Nothing makes Regex.Matches throw ArgumentNullException.
            Dim repcol As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
            sTmdCode = repcol(0).Value.Trim
            sTmlCode = repcol(1).Value.Trim

            Return CloneTML(sTmdCode, sTmlCode)
        End Function

        ''' <summary>
        ''' This instance member ignores the object's own state and delegates to the shared GetBO,
        ''' so any TML instance, even a blank one, can fetch any line.
        ''' </summary>
        Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' The result has two more entries than StandardReferenceCommands, with "|" and then "Test"
        ''' always at the end.
        ''' </summary>
        Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' ToList builds a new list, so adding the extra commands leaves
            ' StandardReferenceCommands unchanged.
            Dim cmds As List(Of String) = velvatix.Helper.Action.StandardReferenceCommands.ToList
            cmds.Add("|")
            cmds.Add("Test")
            Return cmds.ToArray
        End Function

        ''' <summary>
        ''' GetType(TML).ToString gives the namespace-qualified type name, so the value is the same
        ''' for every instance.
        ''' </summary>
        Public Function myFullName() As String Implements IGenPartObject.myFullName
            Return GetType(TML).ToString
        End Function

        Public Function myName() As String Implements IGenPartObject.myName
            Return GetType(TML).ToString.Leaf
        End Function

        ''' <summary>
        ''' This instance member does not use the object's state. It returns whatever
        ''' TMLInfoList.GetTMLInfoList supplies.
        ''' </summary>
        Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
            Return TMLInfoList.GetTMLInfoList
        End Function

#End Region

#Region " Criteria "

        ''' <summary>
        ''' This carries the two keys through the data portal, so it must stay serializable.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' The fields are public so the enclosing TML data portal methods can read them. The
            ''' class is private, so only TML builds or reads it.
            ''' </summary>
            Public _tmdCode As String = String.Empty
            Public _tmlCode As String = String.Empty

            ''' <summary>
            ''' The codes are stored as given, with no trimming or null check.
            ''' </summary>
            Public Sub New(ByVal pTmdCode As String, ByVal pTmlCode As String)
                _tmdCode = pTmdCode
                _tmlCode = pTmlCode
            End Sub
        End Class

#End Region

#Region " ExistsCommand "

        ''' <summary>
        ''' The caller builds the command, Execute carries it to wherever DataPortal_Execute queries
        ''' the table, and the answer comes back in mExists on the returned copy.
        ''' </summary>
        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase

            ''' <summary>
            ''' This is a public field so that it travels with the serialized command. It plays the
            ''' same role as the database code captured by TML's constructor.
            ''' </summary>
            Public _DTB As String = String.Empty
            Public _tmdCode As String = String.Empty
            Public _tmlCode As String = String.Empty
            ''' <summary>
            ''' This is set only by DataPortal_Execute and stays False until the command has run.
            ''' </summary>
            Private mExists As Boolean

            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Public Sub New(ByVal pTmdCode As String, ByVal pTmlCode As String)
                ' This is captured on the calling side for the same reason as in the TML
                ' constructor. The command carries it to wherever DataPortal_Execute runs.
                _DTB = velvatixContext.CurrentBECode
                _tmdCode = pTmdCode
                _tmlCode = pTmlCode
            End Sub

            ''' <summary>
            ''' keyFields is built exactly as in the fetch, and the matches are counted. LINQ to SQL
            ''' turns Count into a SQL count, so no row data is loaded.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()

                Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()
                    Dim keyFields As String = String.Empty
                    Dim psmpList As IQueryable(Of velvatix_RFMSC)
                    ClassSchema(Of TML).SetSubData("_tmdCode", _tmdCode, keyFields)
                    ClassSchema(Of TML).SetSubData("_tmlCode", _tmlCode, keyFields)
                    psmpList = From _row In ctx.DataContext.velvatix_RFMSCs _
                        Where _row.VELVATIX_DB = _DTB _
                        AndAlso _row.VELVATIX_TB = bcj _
                        AndAlso _row.KEY_FIELDS = keyFields
                    ' This is true for one or more matching rows; duplicates are not
                    ' distinguished.
                    mExists = (psmpList.Count > 0)
                End Using

            End Sub

        End Class

#End Region

    End Class

End Namespace
