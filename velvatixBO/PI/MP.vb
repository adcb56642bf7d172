' Defines a CSLA editable business object keyed by MvmntType. LOOKUP, UPDATED and KEY_FIELDS are
' stored as columns of the SSRFMSC table, and every other field is packed into that row's SUN_DATA
' text. Callers create, fetch and delete instances through the shared factories, which go through
' the CSLA data portal to the private DataPortal_Create, DataPortal_Fetch and DataPortal_Delete
' handlers. Changes are persisted by Save, which checks dirtiness and validity, clears the
' MPInfoList cache and then hands off to the base Save that reaches DataPortal_Insert,
' DataPortal_Update or DataPortal_DeleteSelf. FetchObject unpacks SUN_DATA with ClassSchema(Of
' MP).GetSubData, and AddInsertParameters repacks it with SetSubData under the same key strings.
' Validation combines a check on MvmntType with required and regex rules taken from ClassSchema(Of
' MP)._fieldList, and IGenPartObject lets generic code fetch, clone and list the type by name.
Option Strict Off
Option Explicit On
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports System.Linq
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace PI
	''' <summary>
	''' Serializable is needed because CSLA moves the object through the data portal and its Clone
	''' copies it by serialization, so every field, _DTB included, travels with the copy.
	''' </summary>
	<System.Serializable()> _
	Public Class MP
        Inherits BusinessBase(Of MP)
        Implements IGenPartObject

        ''' <summary>
        ''' Used in two roles: as the resource key for the invalid-object message in Save, and as
        ''' the value myName reports to generic IGenPartObject callers.
        ''' </summary>
        Private Const STR_MP As String = "MP"

        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Key of the record, read from and written to the KEY_FIELDS column. Because the property
        ''' is read-only, it is set only by DataPortal_Create, FetchObject and CloneMP.
        ''' </summary>
        Private _mvmntType As String = String.Empty
        ''' <summary>
        ''' Kept in its own LOOKUP column rather than inside the packed SUN_DATA text.
        ''' </summary>
        Private _lookup As String = String.Empty
        ''' <summary>
        ''' Filled from the UPDATED column on fetch; insert and update write today's date to that
        ''' column instead of this value.
        ''' </summary>
        Private _updated As String = String.Empty
        ''' <summary>
        ''' This field and each field below it up to _movDate5 travel inside the single SUN_DATA
        ''' column, packed and unpacked by ClassSchema(Of MP) under a string key equal to the
        ''' field's name.
        ''' </summary>
        Private _mvmntRef As String = String.Empty
        Private _period As String = String.Empty
        Private _location As String = String.Empty
        Private _toLocation As String = String.Empty
        Private _itemCode As String = String.Empty
        Private _mvmntDate As String = String.Empty
        Private _recptRef As String = String.Empty
        Private _quantity As String = String.Empty
        Private _cost1 As String = String.Empty
        Private _cost2 As String = String.Empty
        Private _cost3 As String = String.Empty
        Private _stdValue As String = String.Empty
        Private _latValue As String = String.Empty
        Private _aveValue As String = String.Empty
        Private _auditDate As String = String.Empty
        Private _accntCode As String = String.Empty
        Private _assetCode As String = String.Empty
        Private _assetSub As String = String.Empty
        ''' <summary>
        ''' Ten indexed values, 0 to 9, each with its own property and packed key; the _toAnalM set
        ''' below mirrors them one for one, and no code here copies values between the two sets.
        ''' </summary>
        Private _analM0 As String = String.Empty
        Private _analM1 As String = String.Empty
        Private _analM2 As String = String.Empty
        Private _analM3 As String = String.Empty
        Private _analM4 As String = String.Empty
        Private _analM5 As String = String.Empty
        Private _analM6 As String = String.Empty
        Private _analM7 As String = String.Empty
        Private _analM8 As String = String.Empty
        Private _analM9 As String = String.Empty
        Private _toAnalM0 As String = String.Empty
        Private _toAnalM1 As String = String.Empty
        Private _toAnalM2 As String = String.Empty
        Private _toAnalM3 As String = String.Empty
        Private _toAnalM4 As String = String.Empty
        Private _toAnalM5 As String = String.Empty
        Private _toAnalM6 As String = String.Empty
        Private _toAnalM7 As String = String.Empty
        Private _toAnalM8 As String = String.Empty
        Private _toAnalM9 As String = String.Empty
        Private _tips As String = String.Empty
        Private _convCode As String = String.Empty
        ''' <summary>
        ''' The five _movDesc and five _movDate fields are the only ones whose setters call
        ''' CanWriteProperty before changing the value.
        ''' </summary>
        Private _movDesc1 As String = String.Empty
        Private _movDesc2 As String = String.Empty
        Private _movDesc3 As String = String.Empty
        Private _movDesc4 As String = String.Empty
        Private _movDesc5 As String = String.Empty
        Private _movDate1 As String = String.Empty
        Private _movDate2 As String = String.Empty
        Private _movDate3 As String = String.Empty
        Private _movDate4 As String = String.Empty
        Private _movDate5 As String = String.Empty

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Marks MvmntType as the primary key, not database-generated, for designers and data
        ''' sources that read DataObjectField.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property MvmntType() As String
            Get
                Return _mvmntType
            End Get
        End Property

        ''' <summary>
        ''' Each settable property below follows the same pattern: Nothing becomes an empty string,
        ''' an equal value is ignored, and only a real change reaches PropertyHasChanged.
        ''' </summary>
        Public Property Lookup() As String
            Get
                Return _lookup
            End Get
            Set(ByVal value As String)
                ' Normalising Nothing to an empty string keeps the field non-null, so the Equals
                ' call on the next line and the SetSubData calls in AddInsertParameters never
                ' receive Nothing from a setter.
                If value Is Nothing Then value = String.Empty
                ' String.Equals is ordinal and case-sensitive. Changing "abc" to "ABC" counts as a
                ' change and marks the object dirty, while assigning "abc" again does nothing.
                If Not _lookup.Equals(value) Then
                    _lookup = value
                    ' In CSLA this marks the object dirty, re-runs the validation rules attached
                    ' to "Lookup" and raises PropertyChanged. The string must match the property
                    ' name for those rules and notifications to fire.
                    PropertyHasChanged("Lookup")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Changing Updated marks the object dirty, but insert and update send today's date for the
        ''' UPDATED column, so a value assigned here is not what gets stored.
        ''' </summary>
        Public Property Updated() As String
            Get
                Return _updated
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _updated.Equals(value) Then
                    _updated = value
                    PropertyHasChanged("Updated")
                End If
            End Set
        End Property

        Public Property MvmntRef() As String
            Get
                Return _mvmntRef
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _mvmntRef.Equals(value) Then
                    _mvmntRef = value
                    PropertyHasChanged("MvmntRef")
                End If
            End Set
        End Property

        Public Property Period() As String
            Get
                Return _period
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _period.Equals(value) Then
                    _period = value
                    PropertyHasChanged("Period")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Location and ToLocation are independent strings; no code in this class relates one to
        ''' the other.
        ''' </summary>
        Public Property Location() As String
            Get
                Return _location
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _location.Equals(value) Then
                    _location = value
                    PropertyHasChanged("Location")
                End If
            End Set
        End Property

        Public Property ToLocation() As String
            Get
                Return _toLocation
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toLocation.Equals(value) Then
                    _toLocation = value
                    PropertyHasChanged("ToLocation")
                End If
            End Set
        End Property

        Public Property ItemCode() As String
            Get
                Return _itemCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _itemCode.Equals(value) Then
                    _itemCode = value
                    PropertyHasChanged("ItemCode")
                End If
            End Set
        End Property

        ''' <summary>
        ''' MvmntDate is held as text and never parsed here, so its format is whatever the caller
        ''' assigns or the packed data holds.
        ''' </summary>
        Public Property MvmntDate() As String
            Get
                Return _mvmntDate
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _mvmntDate.Equals(value) Then
                    _mvmntDate = value
                    PropertyHasChanged("MvmntDate")
                End If
            End Set
        End Property

        Public Property RecptRef() As String
            Get
                Return _recptRef
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _recptRef.Equals(value) Then
                    _recptRef = value
                    PropertyHasChanged("RecptRef")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Quantity is held as text. Nothing here converts or range-checks it, so any format check
        ''' comes only from a regex rule added in AddSharedCommonRules when the schema defines one.
        ''' </summary>
        Public Property Quantity() As String
            Get
                Return _quantity
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _quantity.Equals(value) Then
                    _quantity = value
                    PropertyHasChanged("Quantity")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Cost1 to Cost3 and the StdValue, LatValue and AveValue properties below are likewise
        ''' plain strings with no numeric handling in this class.
        ''' </summary>
        Public Property Cost1() As String
            Get
                Return _cost1
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cost1.Equals(value) Then
                    _cost1 = value
                    PropertyHasChanged("Cost1")
                End If
            End Set
        End Property

        Public Property Cost2() As String
            Get
                Return _cost2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cost2.Equals(value) Then
                    _cost2 = value
                    PropertyHasChanged("Cost2")
                End If
            End Set
        End Property

        Public Property Cost3() As String
            Get
                Return _cost3
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _cost3.Equals(value) Then
                    _cost3 = value
                    PropertyHasChanged("Cost3")
                End If
            End Set
        End Property

        Public Property StdValue() As String
            Get
                Return _stdValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _stdValue.Equals(value) Then
                    _stdValue = value
                    PropertyHasChanged("StdValue")
                End If
            End Set
        End Property

        Public Property LatValue() As String
            Get
                Return _latValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _latValue.Equals(value) Then
                    _latValue = value
                    PropertyHasChanged("LatValue")
                End If
            End Set
        End Property

        Public Property AveValue() As String
            Get
                Return _aveValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _aveValue.Equals(value) Then
                    _aveValue = value
                    PropertyHasChanged("AveValue")
                End If
            End Set
        End Property

        Public Property AuditDate() As String
            Get
                Return _auditDate
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _auditDate.Equals(value) Then
                    _auditDate = value
                    PropertyHasChanged("AuditDate")
                End If
            End Set
        End Property

        Public Property AccntCode() As String
            Get
                Return _accntCode
            End Get
            Set(ByVal value As String)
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
                If value Is Nothing Then value = String.Empty
                If Not _assetCode.Equals(value) Then
                    _assetCode = value
                    PropertyHasChanged("AssetCode")
                End If
            End Set
        End Property

        Public Property AssetSub() As String
            Get
                Return _assetSub
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _assetSub.Equals(value) Then
                    _assetSub = value
                    PropertyHasChanged("AssetSub")
                End If
            End Set
        End Property

        Public Property AnalM0() As String
            Get
                Return _analM0
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM0.Equals(value) Then
                    _analM0 = value
                    PropertyHasChanged("AnalM0")
                End If
            End Set
        End Property

        Public Property AnalM1() As String
            Get
                Return _analM1
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM1.Equals(value) Then
                    _analM1 = value
                    PropertyHasChanged("AnalM1")
                End If
            End Set
        End Property

        Public Property AnalM2() As String
            Get
                Return _analM2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM2.Equals(value) Then
                    _analM2 = value
                    PropertyHasChanged("AnalM2")
                End If
            End Set
        End Property

        Public Property AnalM3() As String
            Get
                Return _analM3
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM3.Equals(value) Then
                    _analM3 = value
                    PropertyHasChanged("AnalM3")
                End If
            End Set
        End Property

        Public Property AnalM4() As String
            Get
                Return _analM4
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM4.Equals(value) Then
                    _analM4 = value
                    PropertyHasChanged("AnalM4")
                End If
            End Set
        End Property

        Public Property AnalM5() As String
            Get
                Return _analM5
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM5.Equals(value) Then
                    _analM5 = value
                    PropertyHasChanged("AnalM5")
                End If
            End Set
        End Property

        Public Property AnalM6() As String
            Get
                Return _analM6
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM6.Equals(value) Then
                    _analM6 = value
                    PropertyHasChanged("AnalM6")
                End If
            End Set
        End Property

        Public Property AnalM7() As String
            Get
                Return _analM7
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM7.Equals(value) Then
                    _analM7 = value
                    PropertyHasChanged("AnalM7")
                End If
            End Set
        End Property

        Public Property AnalM8() As String
            Get
                Return _analM8
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM8.Equals(value) Then
                    _analM8 = value
                    PropertyHasChanged("AnalM8")
                End If
            End Set
        End Property

        Public Property AnalM9() As String
            Get
                Return _analM9
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _analM9.Equals(value) Then
                    _analM9 = value
                    PropertyHasChanged("AnalM9")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored under its own "_toAnalM0" key in SUN_DATA; setting it leaves AnalM0 untouched.
        ''' </summary>
        Public Property ToAnalM0() As String
            Get
                Return _toAnalM0
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM0.Equals(value) Then
                    _toAnalM0 = value
                    PropertyHasChanged("ToAnalM0")
                End If
            End Set
        End Property

        Public Property ToAnalM1() As String
            Get
                Return _toAnalM1
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM1.Equals(value) Then
                    _toAnalM1 = value
                    PropertyHasChanged("ToAnalM1")
                End If
            End Set
        End Property

        Public Property ToAnalM2() As String
            Get
                Return _toAnalM2
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM2.Equals(value) Then
                    _toAnalM2 = value
                    PropertyHasChanged("ToAnalM2")
                End If
            End Set
        End Property

        Public Property ToAnalM3() As String
            Get
                Return _toAnalM3
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM3.Equals(value) Then
                    _toAnalM3 = value
                    PropertyHasChanged("ToAnalM3")
                End If
            End Set
        End Property

        Public Property ToAnalM4() As String
            Get
                Return _toAnalM4
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM4.Equals(value) Then
                    _toAnalM4 = value
                    PropertyHasChanged("ToAnalM4")
                End If
            End Set
        End Property

        Public Property ToAnalM5() As String
            Get
                Return _toAnalM5
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM5.Equals(value) Then
                    _toAnalM5 = value
                    PropertyHasChanged("ToAnalM5")
                End If
            End Set
        End Property

        Public Property ToAnalM6() As String
            Get
                Return _toAnalM6
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM6.Equals(value) Then
                    _toAnalM6 = value
                    PropertyHasChanged("ToAnalM6")
                End If
            End Set
        End Property

        Public Property ToAnalM7() As String
            Get
                Return _toAnalM7
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM7.Equals(value) Then
                    _toAnalM7 = value
                    PropertyHasChanged("ToAnalM7")
                End If
            End Set
        End Property

        Public Property ToAnalM8() As String
            Get
                Return _toAnalM8
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM8.Equals(value) Then
                    _toAnalM8 = value
                    PropertyHasChanged("ToAnalM8")
                End If
            End Set
        End Property

        Public Property ToAnalM9() As String
            Get
                Return _toAnalM9
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _toAnalM9.Equals(value) Then
                    _toAnalM9 = value
                    PropertyHasChanged("ToAnalM9")
                End If
            End Set
        End Property

        Public Property Tips() As String
            Get
                Return _tips
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _tips.Equals(value) Then
                    _tips = value
                    PropertyHasChanged("Tips")
                End If
            End Set
        End Property

        Public Property ConvCode() As String
            Get
                Return _convCode
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                If Not _convCode.Equals(value) Then
                    _convCode = value
                    PropertyHasChanged("ConvCode")
                End If
            End Set
        End Property

        Public Property MovDesc1() As String
            Get
                Return _movDesc1
            End Get
            Set(ByVal value As String)
                ' With True as its second argument, CanWriteProperty throws when the current user
                ' may not write MovDesc1, so an unauthorised assignment fails before any value is
                ' compared or stored.
                CanWriteProperty("MovDesc1", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDesc1.Equals(value) Then
                    _movDesc1 = value
                    PropertyHasChanged("MovDesc1")
                End If
            End Set
        End Property

        Public Property MovDesc2() As String
            Get
                Return _movDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDesc2", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDesc2.Equals(value) Then
                    _movDesc2 = value
                    PropertyHasChanged("MovDesc2")
                End If
            End Set
        End Property

        Public Property MovDesc3() As String
            Get
                Return _movDesc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDesc3", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDesc3.Equals(value) Then
                    _movDesc3 = value
                    PropertyHasChanged("MovDesc3")
                End If
            End Set
        End Property

        Public Property MovDesc4() As String
            Get
                Return _movDesc4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDesc4", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDesc4.Equals(value) Then
                    _movDesc4 = value
                    PropertyHasChanged("MovDesc4")
                End If
            End Set
        End Property

        Public Property MovDesc5() As String
            Get
                Return _movDesc5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDesc5", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDesc5.Equals(value) Then
                    _movDesc5 = value
                    PropertyHasChanged("MovDesc5")
                End If
            End Set
        End Property

        ''' <summary>
        ''' MovDate1 holds text, not a date, and like MovDesc1 is guarded by CanWriteProperty; each
        ''' date and description pair is packed under two separate keys.
        ''' </summary>
        Public Property MovDate1() As String
            Get
                Return _movDate1
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDate1", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDate1.Equals(value) Then
                    _movDate1 = value
                    PropertyHasChanged("MovDate1")
                End If
            End Set
        End Property

        Public Property MovDate2() As String
            Get
                Return _movDate2
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDate2", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDate2.Equals(value) Then
                    _movDate2 = value
                    PropertyHasChanged("MovDate2")
                End If
            End Set
        End Property

        Public Property MovDate3() As String
            Get
                Return _movDate3
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDate3", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDate3.Equals(value) Then
                    _movDate3 = value
                    PropertyHasChanged("MovDate3")
                End If
            End Set
        End Property

        Public Property MovDate4() As String
            Get
                Return _movDate4
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDate4", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDate4.Equals(value) Then
                    _movDate4 = value
                    PropertyHasChanged("MovDate4")
                End If
            End Set
        End Property

        Public Property MovDate5() As String
            Get
                Return _movDate5
            End Get
            Set(ByVal value As String)
                CanWriteProperty("MovDate5", True)
                If value Is Nothing Then value = String.Empty
                If Not _movDate5.Equals(value) Then
                    _movDate5 = value
                    PropertyHasChanged("MovDate5")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CSLA uses this value as the object's identity for equality and hashing, so two MP
        ''' instances with the same MvmntType compare as equal whatever their other fields hold.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _mvmntType
        End Function

#End Region

		''' <summary>
		''' Registers the rules that AddBusinessRules applies: a check on MvmntType, plus a
		''' required-string rule, a regex rule, or both for fields described in ClassSchema(Of
		''' MP)._fieldList.
		''' </summary>
		Private Sub AddSharedCommonRules()

            With ValidationRules
                ' MDInfoList.ContainsCode is the rule method attached to MvmntType; its outcome
                ' appears in IsValid and the broken-rules list like that of any other rule.
                .AddRule(AddressOf MDInfoList.ContainsCode, "MvmntType")

                ' Field names come from schema metadata rather than from this class. A schema
                ' entry's FieldName must equal a property name for its rule to be re-checked when
                ' that property's setter calls PropertyHasChanged.
                For Each oClassField As ClassField In ClassSchema(Of MP)._fieldList
                    If oClassField.Required Then .AddRule(AddressOf CommonRules.StringRequired, oClassField.FieldName)
                    ' A pattern of Nothing or "" adds no rule; any other pattern is attached as a
                    ' RegExMatch rule on that field.
                    If Not String.IsNullOrEmpty(oClassField.RegexPattern) Then .AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(oClassField.FieldName, oClassField.RegexPattern))
                Next
            End With
		End Sub

		''' <summary>
		''' CSLA calls this to collect the object's rules; the local rules are added first, then
		''' whatever the base class registers.
		''' </summary>
		Protected Overrides Sub AddBusinessRules()
			AddSharedCommonRules()
			MyBase.AddBusinessRules()
		End Sub

		#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come from the shared factories, BlankMP or the CSLA data portal,
        ''' which creates objects through this non-public constructor.
        ''' </summary>
        Private Sub New()
            ' _DTB is fixed here at construction, so a data-portal call uses the code current
            ' wherever the portal constructs the object.
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
        End Sub

		''' <summary>
		''' Returns an instance that skips DataPortal_Create: MvmntType is empty, no rules have been
		''' checked yet, and nothing is read from the database.
		''' </summary>
		Public Shared Function BlankMP() As Object 'ForBind
            Return New MP
        End Function

		''' <summary>
		''' Runs DataPortal_Create with the given key. The object comes back new with its rules
		''' already evaluated, and nothing is written until Save.
		''' </summary>
		Public Overloads Shared Function NewMP(ByVal mvmntType As String) As MP
            Return DataPortal.Create(Of MP)(New MP.Criteria(mvmntType))
        End Function
        ''' <summary>
        ''' NewBO and GetBO are thin aliases for NewMP and GetMP under generic names.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As MP
            Return NewMP(ID)
        End Function

		''' <summary>
		''' Runs DataPortal_Fetch. If no row matches, the returned object still exists, with
		''' MvmntType and the other fields empty, rather than raising an error.
		''' </summary>
		Public Overloads Shared Function GetMP(ByVal mvmntType As String) As MP
            Return DataPortal.Fetch(Of MP)(New MP.Criteria(mvmntType))
        End Function
        Public Shared Function GetBO(ByVal ID As String) As MP
            Return GetMP(ID)
        End Function

		Public Shared Sub DeleteMP(ByVal mvmntType As String)
            DataPortal.Delete(New MP.Criteria(mvmntType))
        End Sub

		''' <summary>
		''' Guards the CSLA save. The base Save then calls DataPortal_Insert, DataPortal_Update or
		''' DataPortal_DeleteSelf depending on IsNew and IsDeleted, and returns a new instance that
		''' the caller must use in place of this one.
		''' </summary>
		Public Overrides Function Save() As MP
            ' An unchanged object is rejected with the NOTDIRTY message rather than silently
            ' skipped, so a caller that saves unconditionally must check IsDirty first.
            If Not Me.IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            ' IsSavable also requires IsValid, so any broken rule, such as an empty required
            ' schema field, stops the save here with the INVALID message formatted with the STR_MP
            ' resource.
            If Not IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(STR_MP)))
            ' Cleared before the base Save runs, so the cached list is dropped even when the
            ' database call that follows fails.
            MPInfoList.InvalidateCache()
            ' Commits any open BeginEdit level; CSLA refuses to save an object that is still being
            ' edited.
            ApplyEdit()
            Return MyBase.Save()

        End Function

		''' <summary>
		''' Allows a new BO to be created based on this one
		''' </summary>
		''' <param name="mvmntType"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function CloneMP(ByVal mvmntType As String) As MP
            ' Clone copies this object by serialization, including _DTB and the state flags,
            ' before the key is replaced.
            Dim clonedMP As MP = Clone()
            clonedMP._mvmntType = mvmntType 'Needs to be adjusted if more than one key
            ' Marking the copy new sends its next Save to DataPortal_Insert instead of
            ' DataPortal_Update, and also marks it dirty so the IsDirty check in Save passes.
            clonedMP.MarkNew()
            ' Rules are re-run because the key was written straight to the field, bypassing the
            ' setter-driven checks; the MvmntType rule is evaluated against the new key here.
            clonedMP.ValidationRules.CheckRules()
            Return clonedMP
        End Function

		''' <summary>
		''' RunLocal keeps creation on the calling side, so a new object needs no server trip, and
		''' this method touches no database.
		''' </summary>
		<Csla.RunLocal()> _
		Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            ' Only the key is set; every other field keeps its empty default, and _DTB was already
            ' set by the constructor.
            _mvmntType = criteria.MvmntType
            ' Checking rules immediately makes required-field and key rules show as broken on a
            ' fresh object, so IsValid stays false until the caller fills those fields.
            ValidationRules.CheckRules()
        End Sub

		''' <summary>
		''' The connection lives only for this call; the Using block closes it even when
		''' ExecuteFetch throws.
		''' </summary>
		Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                ExecuteFetch(cn, criteria)
            End Using
        End Sub

		Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                ' Filters on three parameters. FetchObject then reads KEY_FIELDS, LOOKUP, UPDATED
                ' and SUN_DATA from the result by column name.
                cm.CommandText = <Script>
SELECT * FROM SSRFMSC WHERE SUN_DB=@SUN_DB AND SUN_TB=@SUN_TB AND KEY_FIELDS=@KEY_FIELDS 
</Script>.Value
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                ' "PMP" is passed literally as @SUN_TB; insert and update pass the same literal,
                ' so the row found here is the one they write.
                cm.Parameters.AddWithValue("@SUN_TB", "PMP")
                cm.Parameters.AddWithValue("@KEY_FIELDS", criteria.MvmntType)
                ' SafeDataReader returns empty strings instead of throwing on NULL columns, so the
                ' Trim calls in FetchObject do not fail on missing values.
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    FetchObject(dr)
                End Using
                ' Rules are checked after loading so that stored values breaking the current
                ' schema rules are reported; this runs even when no row was found.
                ValidationRules.CheckRules()
            End Using
        End Sub

		''' <summary>
		''' Reads only the first row. If the query matched several rows the rest are ignored, and if
		''' it matched none every field keeps its current value.
		''' </summary>
		Private Sub FetchObject(ByVal dr As SafeDataReader)
            'Overwrite all existing variables
            If dr.Read Then
			    ' Trim removes padding on both sides of the stored key, so a key stored as "AB  "
			    ' comes back as "AB".
			    _mvmntType = dr.GetString("KEY_FIELDS").Trim
			    _lookup = dr.GetString("LOOKUP").Trim
			    _updated = dr.GetString("UPDATED").Trim
                ' Only trailing whitespace is removed from the packed text, so any leading
                ' characters stay in place before the text is handed to GetSubData.
                Dim d As String = dr.GetString("SUN_DATA").TrimEnd()
			    ' Each value is extracted by its key and then trimmed on both sides, so whitespace
			    ' at either end of a packed value never reaches the properties.
			    _mvmntRef = ClassSchema(Of MP).GetSubData("_mvmntRef", d).Trim()
			    _period = ClassSchema(Of MP).GetSubData("_period", d).Trim()
			    _location = ClassSchema(Of MP).GetSubData("_location", d).Trim()
			    _toLocation = ClassSchema(Of MP).GetSubData("_toLocation", d).Trim()
			    _itemCode = ClassSchema(Of MP).GetSubData("_itemCode", d).Trim()
			    _mvmntDate = ClassSchema(Of MP).GetSubData("_mvmntDate", d).Trim()
			    _recptRef = ClassSchema(Of MP).GetSubData("_recptRef", d).Trim()
			    _quantity = ClassSchema(Of MP).GetSubData("_quantity", d).Trim()
			    _cost1 = ClassSchema(Of MP).GetSubData("_cost1", d).Trim()
			    _cost2 = ClassSchema(Of MP).GetSubData("_cost2", d).Trim()
			    _cost3 = ClassSchema(Of MP).GetSubData("_cost3", d).Trim()
			    _stdValue = ClassSchema(Of MP).GetSubData("_stdValue", d).Trim()
			    _latValue = ClassSchema(Of MP).GetSubData("_latValue", d).Trim()
			    _aveValue = ClassSchema(Of MP).GetSubData("_aveValue", d).Trim()
			    _auditDate = ClassSchema(Of MP).GetSubData("_auditDate", d).Trim()
			    _accntCode = ClassSchema(Of MP).GetSubData("_accntCode", d).Trim()
			    _assetCode = ClassSchema(Of MP).GetSubData("_assetCode", d).Trim()
			    _assetSub = ClassSchema(Of MP).GetSubData("_assetSub", d).Trim()
			    _analM0 = ClassSchema(Of MP).GetSubData("_analM0", d).Trim()
			    _analM1 = ClassSchema(Of MP).GetSubData("_analM1", d).Trim()
			    _analM2 = ClassSchema(Of MP).GetSubData("_analM2", d).Trim()
			    _analM3 = ClassSchema(Of MP).GetSubData("_analM3", d).Trim()
			    _analM4 = ClassSchema(Of MP).GetSubData("_analM4", d).Trim()
			    _analM5 = ClassSchema(Of MP).GetSubData("_analM5", d).Trim()
			    _analM6 = ClassSchema(Of MP).GetSubData("_analM6", d).Trim()
			    _analM7 = ClassSchema(Of MP).GetSubData("_analM7", d).Trim()
			    _analM8 = ClassSchema(Of MP).GetSubData("_analM8", d).Trim()
			    _analM9 = ClassSchema(Of MP).GetSubData("_analM9", d).Trim()
			    _toAnalM0 = ClassSchema(Of MP).GetSubData("_toAnalM0", d).Trim()
			    _toAnalM1 = ClassSchema(Of MP).GetSubData("_toAnalM1", d).Trim()
			    _toAnalM2 = ClassSchema(Of MP).GetSubData("_toAnalM2", d).Trim()
			    _toAnalM3 = ClassSchema(Of MP).GetSubData("_toAnalM3", d).Trim()
			    _toAnalM4 = ClassSchema(Of MP).GetSubData("_toAnalM4", d).Trim()
			    _toAnalM5 = ClassSchema(Of MP).GetSubData("_toAnalM5", d).Trim()
			    _toAnalM6 = ClassSchema(Of MP).GetSubData("_toAnalM6", d).Trim()
			    _toAnalM7 = ClassSchema(Of MP).GetSubData("_toAnalM7", d).Trim()
			    _toAnalM8 = ClassSchema(Of MP).GetSubData("_toAnalM8", d).Trim()
			    _toAnalM9 = ClassSchema(Of MP).GetSubData("_toAnalM9", d).Trim()
			    _convCode = ClassSchema(Of MP).GetSubData("_convCode", d).Trim()
			    _movDate1 = ClassSchema(Of MP).GetSubData("_movDate1", d).Trim()
			    _movDesc1 = ClassSchema(Of MP).GetSubData("_movDesc1", d).Trim()
			    _movDate2 = ClassSchema(Of MP).GetSubData("_movDate2", d).Trim()
			    _movDesc2 = ClassSchema(Of MP).GetSubData("_movDesc2", d).Trim()
			    _movDate3 = ClassSchema(Of MP).GetSubData("_movDate3", d).Trim()
			    _movDesc3 = ClassSchema(Of MP).GetSubData("_movDesc3", d).Trim()
			    _movDate4 = ClassSchema(Of MP).GetSubData("_movDate4", d).Trim()
			    _movDesc4 = ClassSchema(Of MP).GetSubData("_movDesc4", d).Trim()
			    _movDate5 = ClassSchema(Of MP).GetSubData("_movDate5", d).Trim()
			    _movDesc5 = ClassSchema(Of MP).GetSubData("_movDesc5", d).Trim()
			    _tips = ClassSchema(Of MP).GetSubData("_tips", d).Trim()
            End If
        End Sub

		''' <summary>
		''' Insert new BO
		''' </summary>
		''' <remarks></remarks>
		Protected Overrides Sub DataPortal_Insert()
            ' Same connection handling as the fetch; CSLA calls this when Save runs on an object
            ' with IsNew set.
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                ExecuteInsert(cn)
            End Using
        End Sub

		Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                ' Insert and update call the same stored procedure with identical parameters;
                ' whatever distinguishes the two cases happens inside that procedure, not in this
                ' class.
                cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Builds the full parameter set for the shared procedure: the three row filters, LOOKUP,
		''' UPDATED and the packed SUN_DATA text.
		''' </summary>
		Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            cm.Parameters.AddWithValue("@SUN_TB", "PMP")
            cm.Parameters.AddWithValue("@LOOKUP", _lookup)
            ' UPDATED is set to today's date with a midnight time part at save time; the Updated
            ' property's value is not sent.
            cm.Parameters.AddWithValue("@UPDATED", New velvatix.Helper.SmartDate(DateTime.Today).DBValue)
            cm.Parameters.AddWithValue("@KEY_FIELDS", _mvmntType)
			' sb starts empty and is handed to each SetSubData call below, and whatever it holds
			' afterwards is sent as @SUN_DATA, so a field left out of this list is not stored.
			Dim sb As String = String.Empty
			' These keys must match the ones read in FetchObject character for character, or a
			' saved value will not come back on the next fetch.
			ClassSchema(Of MP).SetSubData("_mvmntRef", _mvmntRef, sb)
			ClassSchema(Of MP).SetSubData("_period", _period, sb)
			ClassSchema(Of MP).SetSubData("_location", _location, sb)
			ClassSchema(Of MP).SetSubData("_toLocation", _toLocation, sb)
			ClassSchema(Of MP).SetSubData("_itemCode", _itemCode, sb)
			ClassSchema(Of MP).SetSubData("_mvmntDate", _mvmntDate, sb)
			ClassSchema(Of MP).SetSubData("_recptRef", _recptRef, sb)
			ClassSchema(Of MP).SetSubData("_quantity", _quantity, sb)
			ClassSchema(Of MP).SetSubData("_cost1", _cost1, sb)
			ClassSchema(Of MP).SetSubData("_cost2", _cost2, sb)
			ClassSchema(Of MP).SetSubData("_cost3", _cost3, sb)
			ClassSchema(Of MP).SetSubData("_stdValue", _stdValue, sb)
			ClassSchema(Of MP).SetSubData("_latValue", _latValue, sb)
			ClassSchema(Of MP).SetSubData("_aveValue", _aveValue, sb)
			ClassSchema(Of MP).SetSubData("_auditDate", _auditDate, sb)
			ClassSchema(Of MP).SetSubData("_accntCode", _accntCode, sb)
			ClassSchema(Of MP).SetSubData("_assetCode", _assetCode, sb)
			ClassSchema(Of MP).SetSubData("_assetSub", _assetSub, sb)
			ClassSchema(Of MP).SetSubData("_analM0", _analM0, sb)
			ClassSchema(Of MP).SetSubData("_analM1", _analM1, sb)
			ClassSchema(Of MP).SetSubData("_analM2", _analM2, sb)
			ClassSchema(Of MP).SetSubData("_analM3", _analM3, sb)
			ClassSchema(Of MP).SetSubData("_analM4", _analM4, sb)
			ClassSchema(Of MP).SetSubData("_analM5", _analM5, sb)
			ClassSchema(Of MP).SetSubData("_analM6", _analM6, sb)
			ClassSchema(Of MP).SetSubData("_analM7", _analM7, sb)
			ClassSchema(Of MP).SetSubData("_analM8", _analM8, sb)
			ClassSchema(Of MP).SetSubData("_analM9", _analM9, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM0", _toAnalM0, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM1", _toAnalM1, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM2", _toAnalM2, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM3", _toAnalM3, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM4", _toAnalM4, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM5", _toAnalM5, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM6", _toAnalM6, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM7", _toAnalM7, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM8", _toAnalM8, sb)
			ClassSchema(Of MP).SetSubData("_toAnalM9", _toAnalM9, sb)
			ClassSchema(Of MP).SetSubData("_tips", _tips, sb)
			ClassSchema(Of MP).SetSubData("_convCode", _convCode, sb)
			ClassSchema(Of MP).SetSubData("_movDate1", _movDate1, sb)
			ClassSchema(Of MP).SetSubData("_movDesc1", _movDesc1, sb)
			ClassSchema(Of MP).SetSubData("_movDate2", _movDate2, sb)
			ClassSchema(Of MP).SetSubData("_movDesc2", _movDesc2, sb)
			ClassSchema(Of MP).SetSubData("_movDate3", _movDate3, sb)
			ClassSchema(Of MP).SetSubData("_movDesc3", _movDesc3, sb)
			ClassSchema(Of MP).SetSubData("_movDate4", _movDate4, sb)
			ClassSchema(Of MP).SetSubData("_movDesc4", _movDesc4, sb)
			ClassSchema(Of MP).SetSubData("_movDate5", _movDate5, sb)
			ClassSchema(Of MP).SetSubData("_movDesc5", _movDesc5, sb)
			' The whole packed text goes as one parameter, so every save rewrites all packed
			' fields, not only those that changed.
			cm.Parameters.AddWithValue("@SUN_DATA", sb)
        End Sub
        ''' <summary>
        ''' Allows BO to be updated if it exists in the DB
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DataPortal_Update()
            ' The connection is opened even for a clean object; in that case only the
            ' stored-procedure call is skipped.
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                ' Save already throws on a clean object, so this guard matters only when
                ' DataPortal_Update is reached some other way; a clean object leaves the row
                ' untouched.
                If IsDirty Then
                    ExecuteUpdate(cn)
                End If
            End Using
        End Sub

		Private Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection)
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"
                ' Reuses AddInsertParameters, so an update sends exactly what an insert would,
                ' including today's date for UPDATED.
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Called by the base Save for an object marked deleted; it deletes by the object's current
		''' key through the same path as DeleteMP.
		''' </summary>
		Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_mvmntType))
        End Sub

		Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()
                ExecuteDelete(cn, criteria)
            End Using
        End Sub

		Private Overloads Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                ' Deletion uses its own procedure with different parameter names, @SUN_DB and
                ' @MvmntType, and sends no @SUN_TB value.
                cm.CommandText = "velvatix_MP_Delete"
                ' _DTB here belongs to the executing instance; for DeleteMP that is the freshly
                ' constructed one, not one from an earlier fetch.
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@MvmntType", criteria.MvmntType)
                cm.ExecuteNonQuery()
            End Using
        End Sub

		''' <summary>
		''' Answers from MPInfoList rather than by querying the database directly, so the result
		''' reflects that list; the info value is not used after the call.
		''' </summary>
		Public Shared Function Exists(ByVal mvmntType As String) As Boolean
            Dim info As MPInfo = Nothing
            Return MPInfoList.ContainsCode(mvmntType, info)
        End Function

		''' <summary>
		''' Creates Clone of current BO
		''' </summary>
		''' <param name="newId">New ID</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            ' Lets generic callers clone through IGenPartObject; the copy is new, revalidated and
            ' carries newId as its key.
            Return CloneMP(newId)
        End Function

		''' <summary>
		''' Fetches BO
		''' </summary>
		''' <param name="id"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
            ' Generic fetch entry point; it ignores the current instance's data and returns a
            ' separately fetched object.
            Return GetMP(id)
        End Function
		''' <summary>
		''' List of commands available
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function myCommands() As String() Implements IGenPartObject.myCommands
            ' The command names come from velvatix.Helper.Action.StandardReferenceCommands, so
            ' this type offers the same list as any other type that returns it.
            Return velvatix.Helper.Action.StandardReferenceCommands()
        End Function
		''' <summary>
		''' Full Name - Including namespace
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Function myFullName() As String Implements IGenPartObject.myFullName
            ' GetType.ToString gives the namespace-qualified name of the runtime type, ending in
            ' PI.MP for this class.
            Return Me.GetType.ToString
        End Function
		''' <summary>
		''' Name
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Function myName() As String Implements IGenPartObject.myName
            ' Returns the constant rather than the runtime type name, so it stays "MP" even for a
            ' subclass, unlike myFullName.
            Return STR_MP
        End Function
		''' <summary>
		''' Returns BOInfoList
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
            ' Returns MPInfoList's list as a plain IList so generic callers can use it without
            ' knowing the item type.
            Return MPInfoList.GetMPInfoList
        End Function

		#End Region

        ''' <summary>
        ''' Serializable because criteria travel through the data portal; being nested in MP lets
        ''' CSLA's data portal identify MP as the type to build for Create, Fetch and Delete calls.
        ''' </summary>
        <System.Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' Carries only the key; _DTB is not part of the criteria, so the instance that
            ''' receives it supplies that value from its own constructor.
            ''' </summary>
            Public MvmntType As String
            Public Sub New(ByVal mvmntType As String)
                Me.MvmntType = mvmntType
            End Sub
        End Class

	End Class

End Namespace
