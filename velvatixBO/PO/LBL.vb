' Loads, edits and saves one set of purchase-order label settings per business entity as a CSLA
' editable object. The private constructor captures the current business-entity code, and fetch,
' save and the existence check are each keyed by that code plus the ZPL table name.
' DataPortal_Fetch parses the stored XML string into forty-one string fields, and the property
' setters normalise and track edits. Save checks dirtiness and validity, then DataPortal_Insert
' rebuilds the whole XML string and writes it back; DataPortal_Update reuses that same write. The
' nested ExistsCommand reports whether a row is already stored, and NewPOLabels refuses to create
' a new object when one is.
Imports System.Xml.XPath
Imports System.Security.Permissions
Imports Csla
Imports velvatix.Helper

Namespace PO
''' <summary>
''' Holds the ZPL purchase-order label settings of the current business entity. They are kept as XML
''' attributes in one row of the shared velvatix_RFMSCs table. Every field is a string, and none is
''' ever Nothing.
''' </summary>
<Serializable()> _
Public Class LBL
    Inherits BusinessBase(Of LBL)
    Implements velvatix.Helper.IGenPartObject, IComparable

    ''' <summary>
    ''' This is the VELVATIX_TB key for this record in velvatix_RFMSCs, used by fetch, save and the
    ''' exists check. Changing it leaves rows already saved under the old key unreachable.
    ''' </summary>
    Public Const ZPL As String = "ZPL"


    ''' <summary>
    ''' Each of the forty-one settings properties follows this pattern. CanWriteProperty with True
    ''' throws when the current user may not write the property. Nothing is turned into
    ''' String.Empty, so the field never holds Nothing, and Fetch and Insert can call Trim on it
    ''' without a null check. Only a real change reaches PropertyHasChanged.
    ''' </summary>
    Public Property AccntCode1() As String
        Get
            Return _accntCode1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode1", True)
            ' Example: with the field at "", assigning Nothing becomes "" and the Equals test
            ' below finds no change. IsDirty therefore stays False, and a later Save throws the
            ' NOTDIRTY error.
            If Value Is Nothing Then Value = String.Empty
            ' String.Equals here is ordinal, case-sensitive and works on untrimmed text. Changing
            ' "A1" to "a1" counts as a change. So does changing "A1" to "A1 ", which marks the
            ' object dirty even though DataPortal_Insert trims both to the same stored value "A1".
            If Not _accntCode1.Equals(Value) Then
                _accntCode1 = Value
                ' PropertyHasChanged marks the object dirty, re-checks the validation rules
                ' registered for this property name and raises PropertyChanged. The name string
                ' must match the property name exactly, or that rule check and notification target
                ' the wrong property.
                PropertyHasChanged("AccntCode1")
            End If
        End Set
    End Property

    Public Property AccntCode2() As String
        Get
            Return _accntCode2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode2.Equals(Value) Then
                _accntCode2 = Value
                PropertyHasChanged("AccntCode2")
            End If
        End Set
    End Property

    Public Property AccntCode3() As String
        Get
            Return _accntCode3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode3.Equals(Value) Then
                _accntCode3 = Value
                PropertyHasChanged("AccntCode3")
            End If
        End Set
    End Property

    Public Property AccntCode4() As String
        Get
            Return _accntCode4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode4.Equals(Value) Then
                _accntCode4 = Value
                PropertyHasChanged("AccntCode4")
            End If
        End Set
    End Property

    Public Property AccntCode5() As String
        Get
            Return _accntCode5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode5.Equals(Value) Then
                _accntCode5 = Value
                PropertyHasChanged("AccntCode5")
            End If
        End Set
    End Property

    Public Property AccntCode6() As String
        Get
            Return _accntCode6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode6.Equals(Value) Then
                _accntCode6 = Value
                PropertyHasChanged("AccntCode6")
            End If
        End Set
    End Property

    Public Property AccntCode7() As String
        Get
            Return _accntCode7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode7.Equals(Value) Then
                _accntCode7 = Value
                PropertyHasChanged("AccntCode7")
            End If
        End Set
    End Property

    Public Property AccntCode8() As String
        Get
            Return _accntCode8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode8", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode8.Equals(Value) Then
                _accntCode8 = Value
                PropertyHasChanged("AccntCode8")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Persisted as the XML attribute _exSuppCode1. Fetch and Insert both hard-code that attribute
    ''' name, so renaming it in one place without the other makes the value stop loading.
    ''' </summary>
    Public Property ExSuppCode1() As String
        Get
            Return _exSuppCode1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExSuppCode1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exSuppCode1.Equals(Value) Then
                _exSuppCode1 = Value
                PropertyHasChanged("ExSuppCode1")
            End If
        End Set
    End Property

    Public Property ExSuppCode2() As String
        Get
            Return _exSuppCode2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExSuppCode2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exSuppCode2.Equals(Value) Then
                _exSuppCode2 = Value
                PropertyHasChanged("ExSuppCode2")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Although these hold free text, they are trimmed on both load and save. Leading and trailing
    ''' spaces entered here are never kept; spaces inside the text are.
    ''' </summary>
    Public Property ExText1() As String
        Get
            Return _exText1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExText1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exText1.Equals(Value) Then
                _exText1 = Value
                PropertyHasChanged("ExText1")
            End If
        End Set
    End Property

    Public Property ExText2() As String
        Get
            Return _exText2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExText2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exText2.Equals(Value) Then
                _exText2 = Value
                PropertyHasChanged("ExText2")
            End If
        End Set
    End Property

    Public Property ExText3() As String
        Get
            Return _exText3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExText3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exText3.Equals(Value) Then
                _exText3 = Value
                PropertyHasChanged("ExText3")
            End If
        End Set
    End Property

    Public Property ExText4() As String
        Get
            Return _exText4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExText4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exText4.Equals(Value) Then
                _exText4 = Value
                PropertyHasChanged("ExText4")
            End If
        End Set
    End Property

    Public Property ExText5() As String
        Get
            Return _exText5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExText5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exText5.Equals(Value) Then
                _exText5 = Value
                PropertyHasChanged("ExText5")
            End If
        End Set
    End Property

    Public Property ExText6() As String
        Get
            Return _exText6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExText6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exText6.Equals(Value) Then
                _exText6 = Value
                PropertyHasChanged("ExText6")
            End If
        End Set
    End Property

    Public Property ExText7() As String
        Get
            Return _exText7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExText7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exText7.Equals(Value) Then
                _exText7 = Value
                PropertyHasChanged("ExText7")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as text like every other field. No numeric parsing or range check happens in this
    ''' class, so any string, including an empty one, is accepted and written.
    ''' </summary>
    Public Property ExValue1() As String
        Get
            Return _exValue1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExValue1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exValue1.Equals(Value) Then
                _exValue1 = Value
                PropertyHasChanged("ExValue1")
            End If
        End Set
    End Property

    Public Property ExValue2() As String
        Get
            Return _exValue2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExValue2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exValue2.Equals(Value) Then
                _exValue2 = Value
                PropertyHasChanged("ExValue2")
            End If
        End Set
    End Property

    Public Property ExValue3() As String
        Get
            Return _exValue3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ExValue3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _exValue3.Equals(Value) Then
                _exValue3 = Value
                PropertyHasChanged("ExValue3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept as a string. A value such as " 12.50 " is saved as "12.50" after trimming, and no
    ''' conversion to a number happens in this class.
    ''' </summary>
    Public Property BasePrice1() As String
        Get
            Return _basePrice1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("BasePrice1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _basePrice1.Equals(Value) Then
                _basePrice1 = Value
                PropertyHasChanged("BasePrice1")
            End If
        End Set
    End Property


    Public Property BasePrice2() As String
        Get
            Return _basePrice2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("BasePrice2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _basePrice2.Equals(Value) Then
                _basePrice2 = Value
                PropertyHasChanged("BasePrice2")
            End If
        End Set
    End Property


    Public Property BasePrice3() As String
        Get
            Return _basePrice3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("BasePrice3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _basePrice3.Equals(Value) Then
                _basePrice3 = Value
                PropertyHasChanged("BasePrice3")
            End If
        End Set
    End Property


    Public Property BasePrice4() As String
        Get
            Return _basePrice4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("BasePrice4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _basePrice4.Equals(Value) Then
                _basePrice4 = Value
                PropertyHasChanged("BasePrice4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Value1 to Value17 map one-to-one onto the attributes _value1 to _value17, which Fetch reads
    ''' and Insert writes by those exact names.
    ''' </summary>
    Public Property Value1() As String
        Get
            Return _value1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value1.Equals(Value) Then
                _value1 = Value
                PropertyHasChanged("Value1")
            End If
        End Set
    End Property

    Public Property Value2() As String
        Get
            Return _value2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value2.Equals(Value) Then
                _value2 = Value
                PropertyHasChanged("Value2")
            End If
        End Set
    End Property

    Public Property Value3() As String
        Get
            Return _value3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value3.Equals(Value) Then
                _value3 = Value
                PropertyHasChanged("Value3")
            End If
        End Set
    End Property
    Public Property Value4() As String
        Get
            Return _value4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value4.Equals(Value) Then
                _value4 = Value
                PropertyHasChanged("Value4")
            End If
        End Set
    End Property
    Public Property Value5() As String
        Get
            Return _value5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value5.Equals(Value) Then
                _value5 = Value
                PropertyHasChanged("Value5")
            End If
        End Set
    End Property
    Public Property Value6() As String
        Get
            Return _value6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value6.Equals(Value) Then
                _value6 = Value
                PropertyHasChanged("Value6")
            End If
        End Set
    End Property
    Public Property Value7() As String
        Get
            Return _value7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value7.Equals(Value) Then
                _value7 = Value
                PropertyHasChanged("Value7")
            End If
        End Set
    End Property
    Public Property Value8() As String
        Get
            Return _value8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value8", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value8.Equals(Value) Then
                _value8 = Value
                PropertyHasChanged("Value8")
            End If
        End Set
    End Property
    Public Property Value9() As String
        Get
            Return _value9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value9", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value9.Equals(Value) Then
                _value9 = Value
                PropertyHasChanged("Value9")
            End If
        End Set
    End Property
    Public Property Value10() As String
        Get
            Return _value10
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value10", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value10.Equals(Value) Then
                _value10 = Value
                PropertyHasChanged("Value10")
            End If
        End Set
    End Property
    Public Property Value11() As String
        Get
            Return _value11
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value11", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value11.Equals(Value) Then
                _value11 = Value
                PropertyHasChanged("Value11")
            End If
        End Set
    End Property
    Public Property Value12() As String
        Get
            Return _value12
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value12", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value12.Equals(Value) Then
                _value12 = Value
                PropertyHasChanged("Value12")
            End If
        End Set
    End Property
    Public Property Value13() As String
        Get
            Return _value13
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value13", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value13.Equals(Value) Then
                _value13 = Value
                PropertyHasChanged("Value13")
            End If
        End Set
    End Property
    Public Property Value14() As String
        Get
            Return _value14
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value14", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value14.Equals(Value) Then
                _value14 = Value
                PropertyHasChanged("Value14")
            End If
        End Set
    End Property
    Public Property Value15() As String
        Get
            Return _value15
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value15", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value15.Equals(Value) Then
                _value15 = Value
                PropertyHasChanged("Value15")
            End If
        End Set
    End Property
    Public Property Value16() As String
        Get
            Return _value16
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value16", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value16.Equals(Value) Then
                _value16 = Value
                PropertyHasChanged("Value16")
            End If
        End Set
    End Property
    Public Property Value17() As String
        Get
            Return _value17
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Value17", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _value17.Equals(Value) Then
                _value17 = Value
                PropertyHasChanged("Value17")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object's identity. Returning the fixed text "POLAB" gives every
    ''' instance the same id, which matches the single stored record per business entity.
    ''' String.Format with no placeholders returns the text unchanged.
    ''' </summary>
    Protected Overloads Overrides Function GetIdValue() As Object
        Return String.Format("POLAB")
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim tobeComparedWith As String
        tobeComparedWith = (IDObject).ToString
        Return 0
    End Function

    'Data variables
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Backing fields all start as String.Empty. A new object, or one whose stored row is missing
    ''' or fails to parse, therefore exposes empty strings rather than Nothing.
    ''' </summary>
    Private _accntCode1 As String = String.Empty
    Private _accntCode2 As String = String.Empty
    Private _accntCode3 As String = String.Empty
    Private _accntCode4 As String = String.Empty
    Private _accntCode5 As String = String.Empty
    Private _accntCode6 As String = String.Empty
    Private _accntCode7 As String = String.Empty
    Private _accntCode8 As String = String.Empty
    Private _exSuppCode1 As String = String.Empty
    Private _exSuppCode2 As String = String.Empty
    Private _exText1 As String = String.Empty
    Private _exText2 As String = String.Empty
    Private _exText3 As String = String.Empty
    Private _exText4 As String = String.Empty
    Private _exText5 As String = String.Empty
    Private _exText6 As String = String.Empty
    Private _exText7 As String = String.Empty
    Private _exValue1 As String = String.Empty
    Private _exValue2 As String = String.Empty
    Private _exValue3 As String = String.Empty
    Private _basePrice1 As String = String.Empty
    Private _basePrice2 As String = String.Empty
    Private _basePrice3 As String = String.Empty
    Private _basePrice4 As String = String.Empty
    Private _value1 As String = String.Empty
    Private _value2 As String = String.Empty
    Private _value3 As String = String.Empty
    Private _value4 As String = String.Empty
    Private _value5 As String = String.Empty
    Private _value6 As String = String.Empty
    Private _value7 As String = String.Empty
    Private _value8 As String = String.Empty

    Private _value9 As String = String.Empty
    Private _value10 As String = String.Empty
    Private _value11 As String = String.Empty
    Private _value12 As String = String.Empty
    Private _value13 As String = String.Empty
    Private _value14 As String = String.Empty
    Private _value15 As String = String.Empty
    Private _value16 As String = String.Empty
    Private _value17 As String = String.Empty

    ''' <summary>
    ''' Holds the raw XML text last loaded or written. It is typed Object but is only ever assigned
    ''' strings here, and Fetch and Insert convert it with CStr.
    ''' </summary>
    Private _data As Object = String.Empty

    'Csla Framework Code
    Public Shared Function BlankLBL() As LBL
        ' Builds the object directly with New, bypassing the data portal. As a result,
        ' DataPortal_Create and its rule check do not run, and the existing-row check in
        ' NewPOLabels is skipped.
        Return New LBL()
    End Function

    ''' <summary>
    ''' Private, so instances come only from the factories here or from the data portal. The
    ''' business-entity code is captured once, at construction, and the object keeps using it for
    ''' its later fetch and save even if the current entity changes afterwards.
    ''' </summary>
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Overrides the CSLA save to add two guard checks and a cache reset before handing off to the
    ''' base data-portal save.
    ''' </summary>
    Public Overrides Function Save() As LBL
        ' Save refuses to run when nothing has changed, so callers must first set at least one
        ' property to a different value.
        If Not IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        ' IsSavable is false while broken validation rules remain. The INVALID message, formatted
        ' with the POLabels resource text, is then thrown before any database work starts.
        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("POLabels")))
        End If

        ' The cache is cleared before the write, and it stays cleared even if the base save then
        ' fails.
        LBLInfo.InvalidateCache()
        ' ApplyEdit commits any BeginEdit level that is still open, because the CSLA base Save
        ' refuses an object whose edit level is above zero.
        ApplyEdit()
        ' The data portal can hand back a different instance from a save. Callers should keep
        ' using the returned LBL rather than the one Save was called on.
        Return MyBase.Save()
    End Function

    'Criteria
    <Serializable()> _
    Private Class Criteria
        ''' <summary>
        ''' Criteria carries no values. The row is selected only by the business-entity code the
        ''' object holds, so every factory passes a fresh, empty instance.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class

    Public Shared Function NewPOLabels() As LBL
        ' Creation is refused when a row for this business entity and ZPL already exists. Callers
        ' who want to edit an existing record must use GetLBL instead.
        If KeyDuplicated() Then
            ' The refusal surfaces as a SecurityException carrying the NOACCESS text, not as a
            ' validation error, so calling code must catch that type.
            Throw New Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("POLabels")))
        End If
        ' DataPortal.Create constructs the object and then runs DataPortal_Create, which is marked
        ' RunLocal, so no server round trip is made.
        Return DataPortal.Create(Of LBL)(New Criteria())
    End Function

    Public Shared Function NewBO(ByVal ID As String) As LBL
        ' The ID argument is ignored; the result depends only on the current business entity.
        Return NewPOLabels()
    End Function

    Public Shared Function GetLBL() As LBL
        ' Fetch never fails for lack of data. When no matching row exists, the returned object
        ' simply has every field empty, and a later save still goes through the insert-or-update
        ' write.
        Return DataPortal.Fetch(Of LBL)(New Criteria())
    End Function

    Public Shared Function GetBO(ByVal ID As String) As LBL
        ' The ID argument is ignored here too; this simply forwards to GetLBL.
        Return GetLBL()
    End Function

    Public Shared Sub DeletePOLabels()
        DataPortal.Delete(New Criteria())
    End Sub

    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ' Evaluates the broken-rule state of the fresh object, so that IsValid and IsSavable are
        ' correct before any property is set.
        ValidationRules.CheckRules()
    End Sub


    ''' <summary>
    ''' Reads the stored row for the object's business entity and turns its XML attributes into
    ''' field values. It does not throw when the row is missing or its XML cannot be parsed.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        ' The CSLA ContextManager shares one data context across nested calls in the same
        ' operation and releases it at the end of the Using block.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

            ' Take 1 makes the loop body run at most once, and not at all when nothing matches. No
            ' ordering is applied, so if several rows ever matched, which one is read is not fixed
            ' by this query.
            For Each _POLabels In From row In ctx.DataContext.velvatix_RFMSCs _
                                  Where (row.VELVATIX_DB = _DTB) _
                                   And row.VELVATIX_TB = LBL.ZPL _
                                   And row.KEY_FIELDS = _DTB _
                                  Select row Take 1

                ' TrimEnd removes trailing whitespace from the stored text before it is parsed;
                ' _data keeps this trimmed text.
                Me._data = _POLabels.PSM_DATA.TrimEnd
                Dim elem As XElement
                Try
                    ' If the text is not well-formed XML, Parse throws before any field is
                    ' assigned. The catch below then logs the error, every field keeps its initial
                    ' empty value, and the method still returns normally.
                    elem = XElement.Parse(CStr(_data))

                    ' The @ axis property returns Nothing for a missing attribute, and Nz is given
                    ' String.Empty as the fallback. Example: _accntCode1=" 4000 " loads as "4000",
                    ' while a row with no _accntCode1 attribute loads as "". Fields are set
                    ' directly, so neither CanWriteProperty nor PropertyHasChanged is involved.
                    Me._accntCode1 = velvatix.Helper.StrUtilities.Nz(elem.@_accntCode1, String.Empty).Trim
                    Me._accntCode2 = velvatix.Helper.StrUtilities.Nz(elem.@_accntCode2, String.Empty).Trim
                    Me._accntCode3 = velvatix.Helper.StrUtilities.Nz(elem.@_accntCode3, String.Empty).Trim
                    Me._accntCode4 = velvatix.Helper.StrUtilities.Nz(elem.@_accntCode4, String.Empty).Trim
                    Me._accntCode5 = velvatix.Helper.StrUtilities.Nz(elem.@_accntCode5, String.Empty).Trim
                    Me._accntCode6 = velvatix.Helper.StrUtilities.Nz(elem.@_accntCode6, String.Empty).Trim
                    Me._accntCode7 = velvatix.Helper.StrUtilities.Nz(elem.@_accntCode7, String.Empty).Trim
                    Me._accntCode8 = velvatix.Helper.StrUtilities.Nz(elem.@_accntCode8, String.Empty).Trim

                    ' Attributes are looked up by name, so their order in the stored XML need not
                    ' match the order here or in Insert. Attributes this code does not ask for are
                    ' ignored.
                    Me._basePrice1 = velvatix.Helper.StrUtilities.Nz(elem.@_basePrice1, String.Empty).Trim
                    Me._basePrice2 = velvatix.Helper.StrUtilities.Nz(elem.@_basePrice2, String.Empty).Trim
                    Me._basePrice3 = velvatix.Helper.StrUtilities.Nz(elem.@_basePrice3, String.Empty).Trim
                    Me._basePrice4 = velvatix.Helper.StrUtilities.Nz(elem.@_basePrice4, String.Empty).Trim
                    Me._exSuppCode1 = velvatix.Helper.StrUtilities.Nz(elem.@_exSuppCode1, String.Empty).Trim
                    Me._exSuppCode2 = velvatix.Helper.StrUtilities.Nz(elem.@_exSuppCode2, String.Empty).Trim
                    Me._exText1 = velvatix.Helper.StrUtilities.Nz(elem.@_exText1, String.Empty).Trim
                    Me._exText2 = velvatix.Helper.StrUtilities.Nz(elem.@_exText2, String.Empty).Trim
                    Me._exText3 = velvatix.Helper.StrUtilities.Nz(elem.@_exText3, String.Empty).Trim
                    Me._exText4 = velvatix.Helper.StrUtilities.Nz(elem.@_exText4, String.Empty).Trim
                    Me._exText5 = velvatix.Helper.StrUtilities.Nz(elem.@_exText5, String.Empty).Trim
                    Me._exText6 = velvatix.Helper.StrUtilities.Nz(elem.@_exText6, String.Empty).Trim
                    Me._exText7 = velvatix.Helper.StrUtilities.Nz(elem.@_exText7, String.Empty).Trim
                    Me._exValue1 = velvatix.Helper.StrUtilities.Nz(elem.@_exValue1, String.Empty).Trim
                    Me._exValue2 = velvatix.Helper.StrUtilities.Nz(elem.@_exValue2, String.Empty).Trim
                    Me._exValue3 = velvatix.Helper.StrUtilities.Nz(elem.@_exValue3, String.Empty).Trim

                    Me._value1 = velvatix.Helper.StrUtilities.Nz(elem.@_value1, String.Empty).Trim
                    Me._value2 = velvatix.Helper.StrUtilities.Nz(elem.@_value2, String.Empty).Trim
                    Me._value3 = velvatix.Helper.StrUtilities.Nz(elem.@_value3, String.Empty).Trim
                    Me._value4 = velvatix.Helper.StrUtilities.Nz(elem.@_value4, String.Empty).Trim
                    Me._value5 = velvatix.Helper.StrUtilities.Nz(elem.@_value5, String.Empty).Trim
                    Me._value6 = velvatix.Helper.StrUtilities.Nz(elem.@_value6, String.Empty).Trim
                    Me._value7 = velvatix.Helper.StrUtilities.Nz(elem.@_value7, String.Empty).Trim
                    Me._value8 = velvatix.Helper.StrUtilities.Nz(elem.@_value8, String.Empty).Trim

                    Me._value9 = velvatix.Helper.StrUtilities.Nz(elem.@_value9, String.Empty).Trim
                    Me._value10 = velvatix.Helper.StrUtilities.Nz(elem.@_value10, String.Empty).Trim
                    Me._value11 = velvatix.Helper.StrUtilities.Nz(elem.@_value11, String.Empty).Trim
                    Me._value12 = velvatix.Helper.StrUtilities.Nz(elem.@_value12, String.Empty).Trim
                    Me._value13 = velvatix.Helper.StrUtilities.Nz(elem.@_value13, String.Empty).Trim
                    Me._value14 = velvatix.Helper.StrUtilities.Nz(elem.@_value14, String.Empty).Trim
                    Me._value15 = velvatix.Helper.StrUtilities.Nz(elem.@_value15, String.Empty).Trim
                    Me._value16 = velvatix.Helper.StrUtilities.Nz(elem.@_value16, String.Empty).Trim
                    Me._value17 = velvatix.Helper.StrUtilities.Nz(elem.@_value17, String.Empty).Trim

                Catch ex As Exception

                    ' Only parsing and reading are guarded. An exception is logged and swallowed:
                    ' fields assigned before the failure keep their loaded values, the rest stay
                    ' empty, and the caller gets no error signal.
                    Helper.TextLogger.Log(ex)

                End Try

            Next


        End Using

    End Sub

    ''' <summary>
    ''' Serialises all forty-one fields into one XML element and writes it through the
    ''' velvatix_RFMSC_InsertUpdate call in a single database operation.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

            ' pDTB is a copy of the same business-entity code and is passed as the key-fields
            ' argument.
            Dim pDTB As String = _DTB
            With Me

                ' Embedded values are trimmed, then escaped by LINQ to XML when the element is
                ' turned into text. A value such as "A&B" is stored as A&amp;B and comes back as
                ' "A&B" through XElement.Parse in Fetch. All forty-one attributes are written even
                ' when empty, as attributes with an empty value.
                Dim elem As XElement = <dt
                                           _accntCode1=<%= _accntCode1.Trim %>
                                           _accntCode2=<%= _accntCode2.Trim %>
                                           _accntCode3=<%= _accntCode3.Trim %>
                                           _accntCode4=<%= _accntCode4.Trim %>
                                           _basePrice1=<%= _basePrice1.Trim %>
                                           _basePrice2=<%= _basePrice2.Trim %>
                                           _basePrice3=<%= _basePrice3.Trim %>
                                           _basePrice4=<%= _basePrice4.Trim %>
                                           _accntCode5=<%= _accntCode5.Trim %>
                                           _accntCode6=<%= _accntCode6.Trim %>
                                           _accntCode7=<%= _accntCode7.Trim %>
                                           _accntCode8=<%= _accntCode8.Trim %>
                                           _exSuppCode1=<%= _exSuppCode1.Trim %>
                                           _exSuppCode2=<%= _exSuppCode2.Trim %>
                                           _exText1=<%= _exText1.Trim %>
                                           _exText2=<%= _exText2.Trim %>
                                           _exText3=<%= _exText3.Trim %>
                                           _exText4=<%= _exText4.Trim %>
                                           _exText5=<%= _exText5.Trim %>
                                           _exText6=<%= _exText6.Trim %>
                                           _exText7=<%= _exText7.Trim %>
                                           _exValue1=<%= _exValue1.Trim %>
                                           _exValue2=<%= _exValue2.Trim %>
                                           _exValue3=<%= _exValue3.Trim %>
                                           _value1=<%= _value1.Trim %>
                                           _value2=<%= _value2.Trim %>
                                           _value3=<%= _value3.Trim %>
                                           _value4=<%= _value4.Trim %>
                                           _value5=<%= _value5.Trim %>
                                           _value6=<%= _value6.Trim %>
                                           _value7=<%= _value7.Trim %>
                                           _value8=<%= _value8.Trim %>
                                           _value9=<%= _value9.Trim %>
                                           _value10=<%= _value10.Trim %>
                                           _value11=<%= _value11.Trim %>
                                           _value12=<%= _value12.Trim %>
                                           _value13=<%= _value13.Trim %>
                                           _value14=<%= _value14.Trim %>
                                           _value15=<%= _value15.Trim %>
                                           _value16=<%= _value16.Trim %>
                                           _value17=<%= _value17.Trim %>
                                       />

                ' _data is set to exactly the text that is sent to the database in the next call.
                ._data = elem.ToString
                ' The record is written with VELVATIX_DB and KEY_FIELDS both set to the business
                ' entity code, and VELVATIX_TB set to ZPL. DataPortal_Fetch filters on exactly
                ' these three values, so a change here must be matched there or the saved row will
                ' not load again. The whole XML string replaces the stored data each time; no
                ' attribute is merged with what was stored before.
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, LBL.ZPL, pDTB, String.Empty, Today.ToSunDate, CStr(_data))

            End With
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()

        ' Updates reuse the insert path, so saving a fetched object and saving a new one make the
        ' same insert-or-update call with the full XML.
        DataPortal_Insert()

    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()

        DataPortal_Delete(New Criteria)

    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

    End Sub

    'Common Code
    Public Shared Function Exists() As Boolean
        ' Exists is another name for KeyDuplicated and returns the same answer.
        Return KeyDuplicated()
    End Function

    ''' <summary>
    ''' Reports whether any row exists for the current business entity and the ZPL table. Each call
    ''' makes a fresh data-portal round trip, and the answer is not cached.
    ''' </summary>
    Public Shared Function KeyDuplicated() As Boolean
        Dim cmd As ExistsCommand
        ' The data portal runs the command, possibly on a server, and returns the executed
        ' instance. Exists must therefore be read from the returned object, not from the one
        ' passed in.
        cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand)
        Return cmd.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Public so that the captured code travels with the serialized command to wherever
        ''' DataPortal_Execute runs.
        ''' </summary>
        Public _DTB As String = String.Empty

        ''' <summary>
        ''' False until DataPortal_Execute runs; its value is carried back to the caller inside the
        ''' returned command.
        ''' </summary>
        Private mExists As Boolean

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New()
            ' Set on the calling side when the command is built, so the query uses the caller's
            ' current business entity.
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' The command's only output is mExists, which this method sets from a single count query.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

                ' This filters on VELVATIX_DB and VELVATIX_TB but not on KEY_FIELDS, which
                ' DataPortal_Fetch also filters on. Any row for this business entity and table
                ' counts, whatever its key. Count > 0 treats one row and several rows the same
                ' way.
                Dim pquery = From _row In ctx.DataContext.velvatix_RFMSCs _
                             Where (_row.VELVATIX_DB = _DTB) _
                                   And _row.VELVATIX_TB = LBL.ZPL

                ' Count runs the query immediately, inside the Using block, so the result is read
                ' before the data context is released.
                mExists = pquery.Count > 0

            End Using

        End Sub

    End Class


    'INTERFACE IMPLEMENTATION

    'Clone the current object
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return Me
    End Function

    'Get a BO from DB
    Public Function getBO1(ByVal id As String) As Object
        ' Delegates to GetBO, which fetches a fresh object from the database. The id is not used,
        ' and the current instance is not returned.
        Return GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        ' Private implementation of the interface's GetBO. It forwards to the public getBO1, so
        ' both entry points behave the same.
        Return Me.getBO1(id)
    End Function

    'List of commands supported (for double click or simple list popup
    'e.g. Amend to allow amend of partially finished record
    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        ' A new one-element array is built on each call, so callers can change the returned array
        ' without affecting later calls.
        Dim tstr() As String = {"Amend"}
        Return tstr
    End Function
    'Fullname
    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        ' Returns the namespace-qualified name of the LBL type, taken from the type itself rather
        ' than the instance.
        Return GetType(LBL).ToString
    End Function
    'Name
    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(LBL).ToString.Leaf
    End Function
    'Partial list
    Public Function myQueryList() As IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return Nothing
    End Function

End Class

End Namespace
