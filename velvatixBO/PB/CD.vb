' Editable CSLA business object for one reference-data record keyed by CalCode. The record is
' stored as a row of velvatix_RFMSCs and filtered by the context code in _DTB and the constant
' table tag _PCD. The factory methods go through the DataPortal to DataPortal_Create, _Fetch,
' _Insert/_Update and _Delete. Fetch splits the row's PSM_DATA text into separate fields with
' ClassSchema(Of CD).GetSubData, and insert packs them back with SetSubData before calling the
' InsertUpdate procedure. Save clears the CDInfoList cache so read-only lists reload after a
' change. Validation rules come from ClassSchema field metadata.
Imports System.Data.Linq
Imports Csla
Imports Csla.Data
Imports velvatix.Helper.Action
Imports velvatix.Helper.Context
Imports velvatix.Helper.jalratoExtensions
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.SpecialMethods
Imports velvatix.Helper

Namespace PB
<Serializable()> _
Public Class CD
    Inherits BusinessBase(Of CD)
    Implements IGenPartObject

#Region " Private Fields "

    ''' <summary>
    ''' Table tag written and matched by every query, so all rows of this type share the same
    ''' VELVATIX_TB value.
    ''' </summary>
    Public Const _PCD As String = "PCD"

    ''' <summary>
    ''' Context code captured in the constructor; fetch, insert and delete all filter on it, so an
    ''' object only reaches rows of the code that was current when it was created.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _calCode As String = String.Empty
    Private _lookUp As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _shortDescriptn As String = String.Empty
    Private _formula As String = String.Empty
    Private _priceBook As String = String.Empty
    Private _noSpliting As String = String.Empty
    Private _updated As String = String.Empty
    Private _decimalPlace As String = 2
    ''' <summary>
    ''' Raw packed PSM_DATA from the last fetch; insert rebuilds the packed text from the individual
    ''' fields instead of reusing this.
    ''' </summary>
    Private _data As String = String.Empty

#End Region

#Region " Business Methods "

    ''' <summary>
    ''' Marks CalCode as the data key for binding; it has no setter because only create, fetch or
    ''' CloneCD assign the key.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property CalCode() As String
        Get
            CanReadProperty("CalCode", True)
            Return _calCode
        End Get
    End Property

    Public Property LookUp() As String
        Get
            CanReadProperty("LookUp", True)
            Return _lookUp
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LookUp", True)
            ' Nothing becomes an empty string, so the Equals call below cannot fail on a null
            ' field; the other string setters follow the same pattern.
            If Value Is Nothing Then Value = String.Empty
            ' PropertyHasChanged runs only on a real change, so assigning an equal value leaves
            ' the object clean.
            If Not _lookUp.Equals(Value) Then
                _lookUp = Value
                PropertyHasChanged("LookUp")
            End If
        End Set
    End Property

    Public Property Descriptn() As String
        Get
            CanReadProperty("Descriptn", True)
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Descriptn", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property ShortDescriptn() As String
        Get
            CanReadProperty("ShortDescriptn", True)
            Return _shortDescriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ShortDescriptn", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _shortDescriptn.Equals(Value) Then
                _shortDescriptn = Value
                PropertyHasChanged("ShortDescriptn")
            End If
        End Set
    End Property

    Public Property Formula() As String
        Get
            CanReadProperty("Formula", True)
            Return _formula
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Formula", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _formula.Equals(Value) Then
                _formula = Value
                PropertyHasChanged("Formula")
            End If
        End Set
    End Property

    Public Property PriceBook() As String
        Get
            CanReadProperty("PriceBook", True)
            Return _priceBook
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PriceBook", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _priceBook.Equals(Value) Then
                _priceBook = Value
                PropertyHasChanged("PriceBook")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as flag text: "Y" in any case reads as True, so a fetched "y" gives True; setting
    ''' True writes "Y" and False writes an empty string, which insert then packs.
    ''' </summary>
    Public Property NoSpliting() As Boolean
        Get
            Return _noSpliting.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' Comparing through the getter means setting the same logical value does nothing, even
            ' when the stored text is "y".
            If NoSpliting = value Then Exit Property
            _noSpliting = If(value, "Y", String.Empty)
            PropertyHasChanged("NoSpliting")
        End Set
    End Property

    Public Property DecimalPlace() As String
        Get
            Return _decimalPlace
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _decimalPlace.Equals(value) Then
                _decimalPlace = value
                PropertyHasChanged("DecimalPlace")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled only from the UPDATED column on fetch; insert stamps its own date, so this value does
    ''' not change until the object is fetched again.
    ''' </summary>
    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get
    End Property

#End Region

#Region " Base Overrides "

    ''' <summary>
    ''' CSLA uses this value for identity, so two objects with the same CalCode count as the same
    ''' object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _calCode
    End Function

#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()
        ' A Required field gets StringRequired and a non-empty RegexPattern adds RegExMatch on the
        ' same field, so one field can carry both rules.
        For Each rule As BusinessRules.ClassField In ClassSchema(Of CD)._fieldList
            If rule.Required Then
                ValidationRules.AddRule( _
                  AddressOf Csla.Validation.CommonRules.StringRequired, _
                  rule.FieldName)
            End If
            If Not String.IsNullOrEmpty(rule.RegexPattern) Then
                ValidationRules.AddRule( _
                  AddressOf Csla.Validation.CommonRules.RegExMatch, _
                  New Csla.Validation.CommonRules.RegExRuleArgs(rule.FieldName, rule.RegexPattern))
            End If
        Next
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so instances come only from the factories or the DataPortal; _DTB is fixed here,
    ''' before any data portal method runs.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        ' Prevent direct creation
    End Sub

    ''' <summary>
    ''' Returns an instance with default fields; no key is set and no rules are checked.
    ''' </summary>
    Public Shared Function BlankCD() As Object
        Return New CD()
    End Function

    Public Shared Function NewCD(ByVal calCode As String) As CD
        Return DataPortal.Create(Of CD)(New Criteria(calCode))
    End Function

    ''' <summary>
    ''' Generic-name alias for NewCD.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As CD
        Return NewCD(ID)
    End Function

    Public Shared Function GetCD(ByVal calCode As String) As CD
        Return DataPortal.Fetch(Of CD)(New Criteria(calCode))
    End Function

    ''' <summary>
    ''' Generic-name alias for GetCD.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As CD
        Return GetCD(ID)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object, through DataPortal_Delete.
    ''' </summary>
    Public Shared Sub DeleteCD(ByVal calCode As String)
        DataPortal.Delete(New Criteria(calCode))
    End Sub

    ''' <summary>
    ''' Throws a ValidationException with localized text when nothing changed or the rules fail, so
    ''' callers get an error instead of a silent no-op.
    ''' </summary>
    Public Overrides Function Save() As CD

        If Not IsDirty Then
            Throw New Csla.Validation.ValidationException(velvatix.Helper.SatResourceProxy.ResStr("NOTDIRTY"))

        ElseIf Not IsSavable Then
            Throw New Csla.Validation.ValidationException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("INVALID"), velvatix.Helper.SatResourceProxy.ResStr("CD")))
        End If
        ' Cleared before the base save runs, so the next list read reloads even if the save then
        ' fails.
        CDInfoList.InvalidateCache()
        Me.ApplyEdit()

        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies the whole object, swaps in the new key and marks it new, so saving the copy inserts a
    ''' separate row; for example, cloning "A1" as "A2" leaves "A1" untouched. Rules are rechecked
    ''' against the new key.
    ''' </summary>
    Public Function CloneCD(ByVal calCode As String) As CD
        Dim m As CD = MyBase.Clone
        m._calCode = calCode
        m.MarkNew()
        m.ValidationRules.CheckRules()

        Return m


    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client; nothing is read from the database, so a new object
    ''' starts with default fields and only its key set.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _calCode = criteria.CalCode
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using db = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Matches on context code, table tag and exact key; Exit For means only the first
            ' match is used, and if nothing matches the fields keep their defaults and no error is
            ' raised.
            For Each rec In ( _
            From _cd In db.DataContext.velvatix_RFMSCs _
            Where _cd.VELVATIX_DB = _DTB AndAlso _cd.VELVATIX_TB = _PCD AndAlso _cd.KEY_FIELDS = criteria.CalCode)
                ' The key is trimmed on both sides, the two descriptions only at the end, and the
                ' other packed fields on both sides; CDInfo trims the same way so both views
                ' agree.
                _calCode = rec.KEY_FIELDS.Trim
                _data = rec.PSM_DATA.TrimEnd
                _lookUp = rec.LOOKUP.TrimEnd
                ' Each name passed to GetSubData must match the name used with SetSubData in
                ' DataPortal_Insert, or that field reads back wrong.
                _descriptn = ClassSchema(Of CD).GetSubData("_descriptn", _data).TrimEnd
                _shortDescriptn = ClassSchema(Of CD).GetSubData("_shortDescriptn", _data).TrimEnd
                _formula = ClassSchema(Of CD).GetSubData("_formula", _data).Trim
                _priceBook = ClassSchema(Of CD).GetSubData("_priceBook", _data).Trim
                _noSpliting = ClassSchema(Of CD).GetSubData("_noSpliting", _data).Trim
                _decimalPlace = ClassSchema(Of CD).GetSubData("_decimalPlace", _data).Trim
                _updated = rec.UPDATED
                Exit For
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using db = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim key As String = _calCode.Trim
            ' sdt starts empty and each SetSubData call below adds one named field, building the
            ' packed text passed as the last argument.
            Dim sdt As String = String.Empty
            ClassSchema(Of CD).SetSubData("_descriptn", _descriptn, sdt)
            ClassSchema(Of CD).SetSubData("_shortDescriptn", _shortDescriptn, sdt)
            ClassSchema(Of CD).SetSubData("_formula", _formula, sdt)
            ClassSchema(Of CD).SetSubData("_priceBook", _priceBook, sdt)
            ClassSchema(Of CD).SetSubData("_noSpliting", _noSpliting, sdt)
            ClassSchema(Of CD).SetSubData("_decimalPlace", _decimalPlace, sdt)
            ' One procedure serves both new and existing keys, which is why DataPortal_Update only
            ' calls this method; the stored date is today's.
            db.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _PCD, key, _lookUp, ToSunDate(Today), sdt)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes by the current key through the same path that DeleteCD uses.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_calCode))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using db = ContextManager(Of REF_DATADataContext).GetDataContext
            ' The query is deferred; DeleteAllOnSubmit marks the matching rows and SubmitChanges
            ' removes them. If nothing matches, nothing is deleted and no error is raised.
            Dim rows = From _cd In db.DataContext.velvatix_RFMSCs _
                Where _cd.VELVATIX_DB = _DTB AndAlso _cd.VELVATIX_TB = _PCD AndAlso _cd.KEY_FIELDS = criteria.CalCode
            db.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(rows)
            db.DataContext.SubmitChanges()
        End Using
    End Sub

#End Region

#Region " Exists "

    ''' <summary>
    ''' Checks the cached CDInfoList instead of the database; the CDInfo found is discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal calCode As String) As Boolean
        Dim cdinfo As CDInfo = Nothing
        Return CDInfoList.ContainsCode(calCode, cdinfo)
    End Function

    Public Function CloneBO(ByVal newId As String) As Object
        Return CloneCD(newId)
    End Function

    ''' <summary>
    ''' Always loads a fresh object from the database by id.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetCD(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return Me.GetType.ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the read-only info list for lookups, not editable CD objects.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return CDInfoList.GetCDInfoList
    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Serializable so it can cross the data portal; it carries only the key.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public CalCode As String

        Public Sub New(ByVal code As String)
            CalCode = code
        End Sub
    End Class

#End Region

End Class
End Namespace
