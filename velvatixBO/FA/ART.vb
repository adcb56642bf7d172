' Defines a CSLA editable object for one asset template, stored as a single row of the shared
' velvatix_RFMSCs table. The row is identified by a database code, the table code "ART" and the
' template key, and most fields are packed into XML attributes in its PSM_DATA column. Factory
' methods route through the data portal: fetch parses that XML into the private fields, while
' insert and update rebuild it and pass it to one insert-or-update procedure. Delete removes every
' matching row. Validation rules and a duplicate-key check guard creation and saving, and saves
' clear the ARTInfoList cache so lists reload.
Imports System.ComponentModel
Imports Csla
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Security.Permissions
Imports velvatix.Helper.Action
Imports velvatix.BO.BusinessRules

Namespace FA

    <Serializable()> _
    Partial Public Class ART
        Inherits Csla.BusinessBase(Of ART)
        Implements velvatix.Helper.IGenPartObject
        Implements IComparable

        ''' <summary>
        ''' Database code used as the VELVATIX_DB filter in the fetch and delete queries and passed
        ''' as the first argument of the insert-or-update procedure, so it must hold the same value
        ''' on load and save or the row will not be matched.
        ''' </summary>
        Private _DTB As String
        ''' <summary>
        ''' Table code that tags this type's rows in the shared table; it also serves as the
        ''' resource key for the object's display name in the NOACCESS and INVALID messages.
        ''' </summary>
        Private Const _SUNTB As String = "ART"
        ''' <summary>
        ''' Template key and identity of the object; it has no setter, so only DataPortal_Create,
        ''' DataPortal_Fetch and CloneART assign it.
        ''' </summary>
        Private _assetTemplate As String
        Private _assetCode As String
        ''' <summary>
        ''' Unlike the other editable fields, the lookup value lives in its own LOOKUP column rather
        ''' than inside the XML in PSM_DATA.
        ''' </summary>
        Private _lookup As String
        ''' <summary>
        ''' Filled only from the UPDATED column on fetch; saving never writes this field back but
        ''' passes today's date to the procedure instead.
        ''' </summary>
        Private _updated As String
        Private _name As String
        Private _startPerd As String
        Private _endPerd As String
        Private _bsAc As String
        Private _plAc As String
        Private _baseMeth As String
        Private _basePerc As Decimal
        ''' <summary>
        ''' Held as a SmartFloat: the property setter writes its Text, while the getter and the XML
        ''' written on save both use its Float value.
        ''' </summary>
        Private _basePostFinVal As SmartFloat
        Private _tableCode As String
        Private _tableCol As String
        Private _convCode As String
        Private _otherMeth As String
        Private _otherPerc As Decimal
        ''' <summary>
        ''' A plain Decimal, unlike the base counterpart, and exposed as a Decimal property with no
        ''' text conversion.
        ''' </summary>
        Private _otherPostFinVal As Decimal
        Private _otherCode As String
        Private _otherCol As String
        Private _analF0 As String
        Private _analF1 As String
        Private _analF2 As String
        Private _analF3 As String
        Private _analF4 As String
        Private _analF5 As String
        Private _analF6 As String
        Private _analF7 As String
        Private _analF8 As String
        Private _analF9 As String
        ''' <summary>
        ''' Raw XML text of the PSM_DATA column; fetch reads it before parsing, and insert
        ''' overwrites it with the freshly built element.
        ''' </summary>
        Private _data As Object

#Region " Business Properties and Methods "

#Region " Properties  "

        ''' <summary>
        ''' DataObjectField(True, False) marks this as the key column, not an identity column, for
        ''' data-binding tools.
        ''' </summary>
        <DataObjectField(True, False)> _
        Public ReadOnly Property AssetTemplate() As String
            Get
                Return _assetTemplate
            End Get
        End Property

        ''' <summary>
        ''' Each string property follows one pattern: check read or write rights, turn Nothing into
        ''' an empty string, and call PropertyHasChanged only when the value really differs, so
        ''' IsDirty and the rule checks fire only on a real change.
        ''' </summary>
        Public Property AssetCode() As String
            Get
                CanReadProperty(True)
                Return _assetCode
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _assetCode.Equals(Value) Then
                    _assetCode = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property Lookup() As String
            Get
                CanReadProperty(True)
                Return _lookup
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _lookup.Equals(Value) Then
                    _lookup = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only and, unlike the editable properties, its getter makes no CanReadProperty
        ''' check.
        ''' </summary>
        Public ReadOnly Property Updated() As String
            Get
                Return _updated
            End Get
        End Property

        Public Property Name() As String
            Get
                CanReadProperty(True)
                Return _name
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _name.Equals(Value) Then
                    _name = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property StartPerd() As String
            Get
                CanReadProperty(True)
                Return _startPerd
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _startPerd.Equals(Value) Then
                    _startPerd = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property EndPerd() As String
            Get
                CanReadProperty(True)
                Return _endPerd
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _endPerd.Equals(Value) Then
                    _endPerd = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property BsAc() As String
            Get
                CanReadProperty(True)
                Return _bsAc
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _bsAc.Equals(Value) Then
                    _bsAc = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property PlAc() As String
            Get
                CanReadProperty(True)
                Return _plAc
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _plAc.Equals(Value) Then
                    _plAc = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        'Method Code : S=Straight Line, D=Double decl, B=Declining Value, M=No Depr, T=Non  depr not accumud, J= Special
        Public Property BaseMeth() As String
            Get
                CanReadProperty(True)
                Return _baseMeth
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _baseMeth.Equals(Value) Then
                    _baseMeth = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        '----------------------------------------------------------------------
        '                        BasePerc
        '----------------------------------------------------------------------
        Public Property BasePerc() As String
            Get
                CanReadProperty(True)
                ' A zero is shown as an empty string so a blank field stands for no percentage;
                ' any other value is the Decimal converted to String implicitly, so 12.5 comes
                ' back as "12.5" in the current culture.
                If _basePerc = 0 Then
                    Return String.Empty
                Else : Return _basePerc
                End If
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                ' Empty or Nothing input is stored as 0. CDec parses in the current culture and
                ' throws InvalidCastException on text such as "abc" before any field changes.
                If String.IsNullOrEmpty(Value) Then
                    Value = 0.ToString
                End If
                If Not _basePerc.Equals(CDec(Value)) Then
                    _basePerc = CDec(Value)
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property BasePostFinVal() As String
            Get
                ' This getter skips CanReadProperty and returns the Float formatted by
                ' ToFinancialAmountStr.
                Return _basePostFinVal.Float.ToFinancialAmountStr()
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If Not _basePostFinVal.Equals(value) Then
                    ' The raw text goes to the SmartFloat's Text property; the value saved later
                    ' is read back from its Float.
                    _basePostFinVal.Text = value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property TableCode() As String
            Get
                CanReadProperty(True)
                Return _tableCode
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _tableCode.Equals(Value) Then
                    _tableCode = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property TableCol() As String
            Get
                CanReadProperty(True)
                Return _tableCol
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _tableCol.Equals(Value) Then
                    _tableCol = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property ConvCode() As String
            Get
                CanReadProperty(True)
                Return _convCode
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _convCode.Equals(Value) Then
                    _convCode = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        'Method Code : S=Straight Line, D=Double decl, B=Declining Value, M=No Depr, T=Non  depr not accumud, J= Special
        Public Property OtherMeth() As String
            Get
                CanReadProperty(True)
                Return _otherMeth
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _otherMeth.Equals(Value) Then
                    _otherMeth = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        '----------------------------------------------------------------------
        '                        OtherPerc
        '----------------------------------------------------------------------
        Public Property OtherPerc() As String
            Get
                CanReadProperty(True)
                ' Same mapping as BasePerc: zero reads as an empty string, and any other value is
                ' converted to text.
                If _otherPerc = 0 Then
                    Return String.Empty
                Else : Return _otherPerc
                End If
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                ' Empty input becomes 0 before CDec, so clearing the field resets the stored
                ' percentage to zero.
                If String.IsNullOrEmpty(Value) Then
                    Value = 0.ToString
                End If
                If Not _otherPerc.Equals(CDec(Value)) Then
                    _otherPerc = CDec(Value)
                    PropertyHasChanged()
                End If
            End Set
        End Property

        '----------------------------------------------------------------------
        '                        OtherPostFinVal
        '----------------------------------------------------------------------
        Public Property OtherPostFinVal() As Decimal
            Get
                CanReadProperty(True)
                ' Unlike OtherPerc, this Decimal is returned as is, so zero stays 0 rather than
                ' becoming empty.
                Return _otherPostFinVal
            End Get
            Set(ByVal Value As Decimal)
                CanWriteProperty(True)
                If Not _otherPostFinVal.Equals(Value) Then
                    _otherPostFinVal = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property OtherCode() As String
            Get
                CanReadProperty(True)
                Return _otherCode
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _otherCode.Equals(Value) Then
                    _otherCode = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property OtherCol() As String
            Get
                CanReadProperty(True)
                Return _otherCol
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _otherCol.Equals(Value) Then
                    _otherCol = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' AnalF0 to AnalF9 are ten free analysis fields, each saved as the XML attribute of the
        ''' same name and trimmed on load and save.
        ''' </summary>
        Public Property AnalF0() As String
            Get
                CanReadProperty(True)
                Return _analF0
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF0.Equals(Value) Then
                    _analF0 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF1() As String
            Get
                CanReadProperty(True)
                Return _analF1
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF1.Equals(Value) Then
                    _analF1 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF2() As String
            Get
                CanReadProperty(True)
                Return _analF2
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF2.Equals(Value) Then
                    _analF2 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF3() As String
            Get
                CanReadProperty(True)
                Return _analF3
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF3.Equals(Value) Then
                    _analF3 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF4() As String
            Get
                CanReadProperty(True)
                Return _analF4
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF4.Equals(Value) Then
                    _analF4 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF5() As String
            Get
                CanReadProperty(True)
                Return _analF5
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF5.Equals(Value) Then
                    _analF5 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF6() As String
            Get
                CanReadProperty(True)
                Return _analF6
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF6.Equals(Value) Then
                    _analF6 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF7() As String
            Get
                CanReadProperty(True)
                Return _analF7
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF7.Equals(Value) Then
                    _analF7 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF8() As String
            Get
                CanReadProperty(True)
                Return _analF8
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF8.Equals(Value) Then
                    _analF8 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

        Public Property AnalF9() As String
            Get
                CanReadProperty(True)
                Return _analF9
            End Get
            Set(ByVal Value As String)
                CanWriteProperty(True)
                If Value Is Nothing Then Value = String.Empty
                If Not _analF9.Equals(Value) Then
                    _analF9 = Value
                    PropertyHasChanged()
                End If
            End Set
        End Property

#End Region


#Region " Methods "

        ''' <summary>
        ''' CSLA uses this key for the object's identity, so two instances with the same template
        ''' key count as the same object.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _assetTemplate
        End Function

        ''' <summary>
        ''' Both sides are trimmed before comparing, so " A01" against "A01 " gives 0. The argument
        ''' may be a key string or any object whose ToString gives the key, and Nothing throws at
        ''' ToString.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

            Dim strid As String

            strid = IDObject.ToString
            Dim strid1 As String = strid.Trim
            ' VB's string operators follow the project's Option Compare setting, so case
            ' sensitivity of this ordering depends on that setting.
            If _assetTemplate.Trim < strid1 Then
                Return -1
            ElseIf _assetTemplate.Trim > strid1 Then
                Return 1
            Else : Return 0
            End If
        End Function
#End Region

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Passes only when both percentages are below 100: 99.99 passes and 100 fails, with no
        ''' lower bound. It reads the fields directly, so it sees the stored Decimals rather than
        ''' the text the properties return.
        ''' </summary>
        Private Shared Function PercentValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim d As ART = CType(Target, ART)
            If d._basePerc < 100 AndAlso d._otherPerc < 100 Then Return True
            e.Description = ResStr("DEPNPERCENTRULE")
            Return False
        End Function

        Private Sub AddSharedCommonRules()
            '    Common Rules 
            ValidationRules.AddRule(AddressOf PercentValidator, "BasePerc")
            ValidationRules.AddRule(AddressOf PercentValidator, "OtherPerc")

            ' The pattern accepts exactly one capital letter from S, D, B, M, T, J, or a value
            ' that is empty or only whitespace: "S" and "" pass, while "s" and "SD" fail.
            ValidationRules.AddRule(New Csla.Validation.RuleHandler(AddressOf Csla.Validation.CommonRules.RegExMatch),
                    New Csla.Validation.CommonRules.RegExRuleArgs("BaseMeth", "^[SDBMTJ]$|^[\s]*$"))

            ValidationRules.AddRule(New Csla.Validation.RuleHandler(AddressOf Csla.Validation.CommonRules.RegExMatch),
                    New Csla.Validation.CommonRules.RegExRuleArgs("OtherMeth", "^[SDBMTJ]$|^[\s]*$"))

        End Sub

        ''' <summary>
        ''' Shared rules are added first, then a rule for each field listed in ClassSchema(Of ART):
        ''' StringRequired at priority 0 for required fields and RegExMatch at priority 1 for fields
        ''' with a pattern. In CSLA, lower priorities run first.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            'Common Rules 
            AddSharedCommonRules()
            Dim fld As ClassField
            For Each fld In ClassSchema(Of ART)._fieldList
                If fld.Required Then
                    ' Priority 0 places the required check ahead of the pattern check on the same
                    ' field.
                    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, fld.FieldName, 0)
                End If
                If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                    ValidationRules.AddRule(
                   New CSLA.Validation.RuleHandler(AddressOf Csla.Validation.CommonRules.RegExMatch),
                   New Csla.Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
                End If

            Next

            MyBase.AddBusinessRules()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Builds an instance directly, without the data portal, and runs every rule at once so
        ''' broken rules show before any input. The key stays unassigned.
        ''' </summary>
        Public Shared Function BlankART() As ART
            Dim obj As New ART()
            obj.ValidationRules.CheckRules()
            Return obj
        End Function

        ''' <summary>
        ''' Makes a data-portal round trip through ExistsCommand first. A taken key raises
        ''' SecurityException with the NOACCESS message formatted with the display name. Otherwise
        ''' DataPortal_Create receives the key through Criteria.
        ''' </summary>
        Public Shared Function NewART(ByVal pAssetTemplate As String) As ART
            If KeyDuplicated(pAssetTemplate) Then
                Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr(_SUNTB)))
            End If
            Return DataPortal.Create(Of ART)(New Criteria(pAssetTemplate))
        End Function

        ''' <summary>
        ''' Trims the id before creating, so " A01 " and "A01" name the same template. ID.ToString
        ''' on a String returns the same text, and Nothing throws.
        ''' </summary>
        Public Shared Function NewBO(ID As String) As ART
            Dim strid As String
            strid = ID.ToString
            Dim strid1 As String = strid.Trim
            Return NewART(strid1)
        End Function

        ''' <summary>
        ''' If no row matches, the fetch loop never runs: no field is loaded, no exception is
        ''' raised, and the key is not copied from the criteria.
        ''' </summary>
        Public Shared Function GetART(ByVal pAssetTemplate As String) As ART
            Return DataPortal.Fetch(Of ART)(New Criteria(pAssetTemplate))
        End Function

        ''' <summary>
        ''' Same trimming as NewBO, so lookups ignore surrounding spaces in the id.
        ''' </summary>
        Public Shared Function GetBO(ID As String) As ART
            Dim strid As String
            strid = ID.ToString
            Dim strid1 As String = strid.Trim
            Return GetART(strid1)
        End Function

        ''' <summary>
        ''' Deletes by key straight away through DataPortal_Delete, with no fetch first.
        ''' </summary>
        Public Shared Sub DeleteART(ByVal pAssetTemplate As String)
            DataPortal.Delete(New Criteria(pAssetTemplate))
        End Sub

        ''' <summary>
        ''' Refuses to save an unchanged object with NOTDIRTY and an unsavable one with INVALID.
        ''' ApplyEdit commits any open edit level, because CSLA will not save a root object while it
        ''' is still being edited.
        ''' </summary>
        Public Overrides Function Save() As ART
            If Not IsDirty Then
                Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
            End If

            If Not IsSavable Then
                Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr(_SUNTB)))
            End If

            ApplyEdit()
            ' Clears the cache on the calling side before saving; the server side is cleared again
            ' in DataPortal_OnDataPortalInvokeComplete.
            ARTInfoList.InvalidateCache()
            ' CSLA's Save returns a new instance from the data portal, so callers must keep the
            ' returned object and drop this one.
            Return MyBase.Save

        End Function

        ''' <summary>
        ''' Clone makes a deep copy, the key is replaced with the trimmed id, and MarkNew makes the
        ''' next save insert the copy. Rules are rechecked against the new key before the edit is
        ''' committed.
        ''' </summary>
        Public Function CloneART(ByVal ID As String) As ART
            Dim obj As ART = Me.Clone()
            Dim strNewID As String = ID.Trim()
            obj._assetTemplate = strNewID
            obj.MarkNew()
            obj.ValidationRules.CheckRules()
            obj.ApplyEdit()
            Return obj
        End Function

#End Region


#Region " Data Access "

        ''' <summary>
        ''' RunLocal keeps creation on the client, because it only copies the key and runs the rules
        ''' with no database access.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
            _assetTemplate = criteria._assetTemplate
            ValidationRules.CheckRules()
        End Sub


        ''' <summary>
        ''' Rows are matched by database code, table code and key. Every matching row is assigned in
        ''' turn, so if more than one matched, the last row's values would remain.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
            With criteria
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

                    Dim SPs = From _ART In ctx.DataContext.velvatix_RFMSCs Where _ART.VELVATIX_DB = _DTB AndAlso _ART.VELVATIX_TB = _SUNTB AndAlso _ART.KEY_FIELDS = ._assetTemplate

                    For Each row In SPs
                        ' TrimEnd strips trailing spaces from the column values before they are
                        ' stored or parsed.
                        _data = row.PSM_DATA.TrimEnd()
                        _assetTemplate = row.KEY_FIELDS.TrimEnd()
                        _lookup = row.LOOKUP.TrimEnd
                        _updated = row.UPDATED.TrimEnd

                        ' A parse or conversion failure is logged and rethrown, so no partly
                        ' loaded object is returned.
                        Try
                            ' The @ axis returns Nothing for a missing attribute, so each read
                            ' passes an empty-string or 0 fallback to Nz before trimming; an older
                            ' row that lacks a newer attribute still loads.
                            Dim theElement As XElement = XElement.Parse(CStr(_data))
                            _assetCode = Nz(theElement.@_assetCode, String.Empty).Trim
                            _name = Nz(theElement.@_name, String.Empty).Trim
                            _startPerd = Nz(theElement.@_startPerd, String.Empty).Trim
                            _endPerd = Nz(theElement.@_endPerd, String.Empty).Trim
                            _bsAc = Nz(theElement.@_bsAc, String.Empty).Trim
                            _plAc = Nz(theElement.@_plAc, String.Empty).Trim

                            _baseMeth = Nz(theElement.@_baseMeth, String.Empty).Trim
                            ' Numbers are parsed with the invariant culture to match the XML
                            ' written on save, so "12.5" loads as 12.5 whatever the user's locale.
                            ' A malformed value throws FormatException into the handler below.
                            _basePerc = Decimal.Parse(Nz(theElement.@_basePerc, 0).Trim, System.Globalization.CultureInfo.InvariantCulture)
                            _basePostFinVal.Float = Decimal.Parse(Nz(theElement.@_basePostFinVal, 0).Trim, System.Globalization.CultureInfo.InvariantCulture)

                            _tableCode = Nz(theElement.@_tableCode, String.Empty).Trim
                            _tableCol = Nz(theElement.@_tableCol, String.Empty).Trim
                            _convCode = Nz(theElement.@_convCode, String.Empty).Trim

                            _otherMeth = Nz(theElement.@_otherMeth, String.Empty).Trim
                            _otherPerc = Decimal.Parse(Nz(theElement.@_otherPerc, 0).TrimEnd, System.Globalization.CultureInfo.InvariantCulture)
                            _otherPostFinVal = Decimal.Parse(Nz(theElement.@_otherPostFinVal, 0).Trim, System.Globalization.CultureInfo.InvariantCulture)

                            _otherCode = Nz(theElement.@_otherCode, String.Empty).Trim
                            _otherCol = Nz(theElement.@_otherCol, String.Empty).Trim

                            _analF0 = Nz(theElement.@_analF0, String.Empty).Trim
                            _analF1 = Nz(theElement.@_analF1, String.Empty).Trim
                            _analF2 = Nz(theElement.@_analF2, String.Empty).Trim
                            _analF3 = Nz(theElement.@_analF3, String.Empty).Trim
                            _analF4 = Nz(theElement.@_analF4, String.Empty).Trim
                            _analF5 = Nz(theElement.@_analF5, String.Empty).Trim
                            _analF6 = Nz(theElement.@_analF6, String.Empty).Trim
                            _analF7 = Nz(theElement.@_analF7, String.Empty).Trim
                            _analF8 = Nz(theElement.@_analF8, String.Empty).Trim
                            _analF9 = Nz(theElement.@_analF9, String.Empty).Trim


                        Catch ex As Exception
                            ' The bare Throw rethrows the original exception with its stack trace
                            ' intact after logging.
                            TextLogger.Log(ex)
                            Throw
                        End Try

                    Next
                End Using
            End With
        End Sub

        ''' <summary>
        ''' Builds one &lt;dt&gt; element holding every XML-stored field as an attribute. Embedded
        ''' Decimals are written in XML's invariant format, which DataPortal_Fetch's invariant parse
        ''' reads back.
        ''' </summary>
        Protected Overloads Overrides Sub DataPortal_Insert()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

                Dim st As String = _assetTemplate
                With Me
                    Dim DT As XElement = <dt
                                             _assetCode=<%= _assetCode.Trim %>
                                             _name=<%= _name.TrimEnd %>
                                             _startPerd=<%= _startPerd %>
                                             _endPerd=<%= _endPerd %>
                                             _bsAc=<%= _bsAc.Trim %>
                                             _plAc=<%= _plAc.Trim %>
                                             _baseMeth=<%= _baseMeth.Trim %>
                                             _basePerc=<%= _basePerc %>
                                             _basePostFinVal=<%= _basePostFinVal.Float %>
                                             _tableCode=<%= _tableCode.Trim %>
                                             _tableCol=<%= _tableCol.Trim %>
                                             _convCode=<%= _convCode.Trim %>
                                             _otherMeth=<%= _otherMeth.Trim %>
                                             _otherPerc=<%= _otherPerc %>
                                             _otherPostFinVal=<%= _otherPostFinVal %>
                                             _otherCode=<%= _otherCode %>
                                             _otherCol=<%= _otherCol %>
                                             _analF0=<%= _analF0.Trim %>
                                             _analF1=<%= _analF1.Trim %>
                                             _analF2=<%= _analF2.Trim %>
                                             _analF3=<%= _analF3.Trim %>
                                             _analF4=<%= _analF4.Trim %>
                                             _analF5=<%= _analF5.Trim %>
                                             _analF6=<%= _analF6.Trim %>
                                             _analF7=<%= _analF7.Trim %>
                                             _analF8=<%= _analF8.Trim %>
                                             _analF9=<%= _analF9.Trim %>/>

                    _data = DT.ToString

                    ' A single procedure call keyed by database code, table code and key writes
                    ' the lookup, today's date from ToSunDate and the XML; that is why
                    ' DataPortal_Update can reuse this method.
                    ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _SUNTB, st, _lookup, Today.ToSunDate(), _data)
                End With
            End Using
        End Sub


        Protected Overrides Sub DataPortal_Update()
            ' Update and insert share one path because the procedure both inserts and updates.
            DataPortal_Insert()
        End Sub

        Protected Overloads Overrides Sub DataPortal_DeleteSelf()
            ' Deferred deletion, where the object is marked deleted and then saved, removes the
            ' row by the current key through the same delete as DeleteART.
            DataPortal_Delete(New Criteria(_assetTemplate))
        End Sub

        Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

            With criteria

                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

                    Dim SPs = From _ART In ctx.DataContext.velvatix_RFMSCs Where _ART.VELVATIX_DB = _DTB AndAlso _ART.VELVATIX_TB = _SUNTB AndAlso _ART.KEY_FIELDS = ._assetTemplate

                    ' DeleteAllOnSubmit queues every row the query matches, and SubmitChanges runs
                    ' the deletes; if nothing matches, nothing is removed and no error is raised.
                    ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(SPs)
                    ctx.DataContext.SubmitChanges()
                End Using
            End With
        End Sub

        ''' <summary>
        ''' Clears ARTInfoList cache so it gets reloaded next time
        ''' it is requested.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            ' This runs after every data portal operation on this type but clears the cache only
            ' when executing on the server; Save clears it on the calling side.
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then

                ARTInfoList.InvalidateCache()

            End If
        End Sub

#End Region


#Region " Exists Command "

        ''' <summary>
        ''' Verify existence of asset template
        ''' </summary>
        ''' <param name="pAssetTemplate"></param>
        ''' <returns></returns>
        Public Shared Function Exists(ByVal pAssetTemplate As String) As Boolean

            ' Answers from the cached ARTInfoList rather than the database, unlike KeyDuplicated.
            ' The lookup's out value qdto is ignored.
            Dim tst As String = pAssetTemplate
            Dim qdto As ARTInfo = Nothing
            Return ARTInfoList.ContainsCode(tst, qdto)

        End Function

        Public Shared Function KeyDuplicated(pAssetTemplate As String) As Boolean
            Dim result As ExistsCommand
            ' Executing the command through the data portal runs its query wherever data access is
            ' configured and brings back only the Exists flag.
            result = DataPortal.Execute(Of ExistsCommand)(
                      New ExistsCommand(pAssetTemplate))
            Return result.Exists
        End Function

        '''<Summary>
        ''' Supportive Class for Edit Task
        ''' </Summary>

        <Serializable()> _
        Private Class Criteria
            ''' <summary>
            ''' Serializable so the key can travel to a remote data portal for create, fetch and
            ''' delete.
            ''' </summary>
            Public Sub New(ByVal pAssetTemplate As String)
                _assetTemplate = pAssetTemplate
            End Sub
            Public _assetTemplate As String = String.Empty
        End Class

        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase

            Public _DTB As String = String.Empty
            Public _assetTemplate As String = String.Empty

            Public Sub New(ByVal pAssetTemplate As String)
                ' The database code is taken from the caller's context when the command is built,
                ' so a server-side run checks the caller's database code.
                _DTB = velvatixContext.CurrentBECode
                _assetTemplate = pAssetTemplate
            End Sub


            Private mExists As Boolean
            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Protected Overrides Sub DataPortal_Execute()
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

                    Dim SPs = From _row In ctx.DataContext.velvatix_RFMSCs
                        Where _row.VELVATIX_DB = _DTB AndAlso _row.VELVATIX_TB = _SUNTB AndAlso _row.KEY_FIELDS = _assetTemplate

                    ' Count turns into a single count query, and any matching row, including
                    ' duplicates, makes Exists true.
                    mExists = SPs.Count > 0
                End Using
            End Sub
        End Class

#End Region


#Region " IGenPartObject, IQLookup, "

        ''' <summary>
        ''' These members adapt the object to IGenPartObject by delegating to existing methods;
        ''' Shadows hides any base member of the same name.
        ''' </summary>
        Public Shadows Function CloneBO(newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return CloneART(newId)
        End Function

        Public Shadows Function getBO1(id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        Public Shadows Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Return StandardReferenceCommands()
        End Function

        ''' <summary>
        ''' Both names come from the runtime type; myName passes the full type name through Leaf.
        ''' </summary>
        Public Shadows Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(ART).ToString
        End Function

        Public Shadows Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return GetType(ART).ToString.Leaf
        End Function

        Public Shadows Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            ' Returns ARTInfoList's list, the same cache that Save and the data portal callback
            ' clear.
            Return ARTInfoList.GetARTInfoList
        End Function

#End Region

    End Class
End Namespace
