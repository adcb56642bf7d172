' Keeps one posting template in memory as a CSLA editable object and moves it to and from a single
' row of velvatix_RFMSCs. The factory methods send creation, loading, deletion and saving through
' the data portal, which then calls the DataPortal_ methods. Fetch unpacks the row's PSM_DATA text
' into the string fields with ClassSchema.GetSubData. Insert packs the same fields back with
' SetSubData and calls the insert-or-update procedure. Every query filters on the entity code
' captured at construction, the zx tag and the template code, and ExistsCommand runs that same
' filter to detect duplicates.
Imports velvatix.Helper
Imports System.Linq
Imports System.Data.Linq
Imports System.Data.Linq.SqlClient
Imports Csla

Namespace CO

''' <summary>
''' A posting template stored as one row of the shared velvatix_RFMSCs table. The row is keyed by
''' business entity, table tag and code, and every other field is packed into one text column.
''' </summary>
<Serializable()> _
Public Class ALT
    Inherits BusinessBase(Of ALT)
    Implements IGenPartObject, IComparable

#Region " Class info for  collection list display "

    ''' <summary>
    ''' Written to and matched against VELVATIX_TB so this class's rows stay apart from other kinds
    ''' of rows in the same table.
    ''' </summary>
    Friend Const zx As String = "ALT"
    ''' <summary>
    ''' Business entity code. All reads, writes and deletes are confined to rows with this value in
    ''' VELVATIX_DB.
    ''' </summary>
    Private _DTB As String = String.Empty

#End Region

#Region " Business Properties and Methods "

#Region " Property Declarations "

    ''' <summary>
    ''' All fields are text and start empty, and the setters turn Nothing into empty, so Equals and
    ''' SetSubData can be called on them without null checks. Apart from _altCode, each field is
    ''' stored by its own name inside PSM_DATA. A new field needs a matching line in both
    ''' DataPortal_Fetch and DataPortal_Insert, or it will not survive a save and reload.
    ''' </summary>
    Private _altCode As String = String.Empty
    ''' <summary>
    ''' Set through Reverse, this holds "Y" for true and an empty string for false. A fetched value
    ''' is only trimmed, so it can hold other text, which Reverse reads as True only when it is "y"
    ''' or "Y".
    ''' </summary>
    Private _reverse As String = String.Empty
    Private _comments As String = String.Empty
    Private _updated As String = String.Empty
    Private _accntCode As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _amount As String = String.Empty
    Private _otherAmt As String = String.Empty
    Private _convCode As String = String.Empty
    Private _dC As String = String.Empty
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
    ''' <summary>
    ''' The Ofs fields repeat the main line's account, description, conversion code, DC and ten
    ''' analysis slots as a second set. They are packed after the main set in PSM_DATA.
    ''' </summary>
    Private _ofsOption As String = String.Empty
    Private _ofsAccntCode As String = String.Empty
    Private _ofsDescriptn As String = String.Empty
    Private _ofsConvCode As String = String.Empty
    Private _ofsDC As String = String.Empty
    Private _ofsAnalT0 As String = String.Empty
    Private _ofsAnalT1 As String = String.Empty
    Private _ofsAnalT2 As String = String.Empty
    Private _ofsAnalT3 As String = String.Empty
    Private _ofsAnalT4 As String = String.Empty
    Private _ofsAnalT5 As String = String.Empty
    Private _ofsAnalT6 As String = String.Empty
    Private _ofsAnalT7 As String = String.Empty
    Private _ofsAnalT8 As String = String.Empty
    Private _ofsAnalT9 As String = String.Empty

#End Region

#Region " Properties and Methods "

    ''' <summary>
    ''' Marks AltCode as a primary key, not an identity column, for data-bound designers. There is
    ''' no setter: only DataPortal_Create, DataPortal_Fetch and CloneALT assign the code.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AltCode() As String
        Get
            Return _altCode
        End Get
    End Property

    Public Property Reverse() As Boolean
        Get
            ' The getter is lenient: " Y", "y" and "Y" all give True, and anything else, including
            ' an empty string, gives False.
            Return _reverse.Trim.Equals("Y", System.StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            ' With True as the second argument, CSLA throws a SecurityException when the current
            ' user may not write this property, so nothing changes. Every setter below starts the
            ' same way.
            CanWriteProperty("Reverse", True)
            ' Not applies to the whole comparison, so this reads Not ((_reverse = "Y") = value),
            ' and the field is rewritten only when its exact-match state differs from value.
            ' Unlike the getter, the check is exact and untrimmed. With a fetched "y", setting
            ' True still rewrites the field to "Y" and marks the object dirty.
            If Not _reverse = "Y" = value Then
                If value Then _reverse = "Y" Else _reverse = String.Empty
                PropertyHasChanged("Reverse")
            End If
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Comments", True)
            ' Every string setter below follows this pattern. Nothing becomes empty so the field
            ' never holds Nothing. PropertyHasChanged runs only on a real, case-sensitive change,
            ' so assigning the same text leaves IsDirty as it was and checks no rules.
            If value Is Nothing Then value = String.Empty
            If _comments.Equals(value) = False Then
                _comments = value
                PropertyHasChanged("Comments")
            End If
        End Set
    End Property

    Public Property Updated() As String
        Get
            Return _updated
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Updated", True)
            If value Is Nothing Then value = String.Empty
            If _updated.Equals(value) = False Then
                _updated = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    Public Property AccntCode() As String
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AccntCode", True)
            If value Is Nothing Then value = String.Empty
            If _accntCode.Equals(value) = False Then
                _accntCode = value
                PropertyHasChanged("AccntCode")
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
            If _descriptn.Equals(value) = False Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Amount and OtherAmt are plain text, and no numeric check is made here. Any format control
    ''' comes from the schema's required and pattern rules added in AddBusinessRules.
    ''' </summary>
    Public Property Amount() As String
        Get
            Return _amount
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Amount", True)
            If value Is Nothing Then value = String.Empty
            If _amount.Equals(value) = False Then
                _amount = value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    Public Property OtherAmt() As String
        Get
            Return _otherAmt
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OtherAmt", True)
            If value Is Nothing Then value = String.Empty
            If _otherAmt.Equals(value) = False Then
                _otherAmt = value
                PropertyHasChanged("OtherAmt")
            End If
        End Set
    End Property

    Public Property ConvCode() As String
        Get
            Return _convCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ConvCode", True)
            If value Is Nothing Then value = String.Empty
            If _convCode.Equals(value) = False Then
                _convCode = value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' DC accepts any text, and the fetch trims it fully. OfsDC is read back with TrimEnd only.
    ''' </summary>
    Public Property DC() As String
        Get
            Return _dC
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DC", True)
            If value Is Nothing Then value = String.Empty
            If _dC.Equals(value) = False Then
                _dC = value
                PropertyHasChanged("DC")
            End If
        End Set
    End Property

    Public Property AnalT0() As String
        Get
            Return _analT0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AnalT0", True)
            If value Is Nothing Then value = String.Empty
            If _analT0.Equals(value) = False Then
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
            If _analT1.Equals(value) = False Then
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
            If _analT2.Equals(value) = False Then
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
            If _analT3.Equals(value) = False Then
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
            If _analT4.Equals(value) = False Then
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
            If _analT5.Equals(value) = False Then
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
            If _analT6.Equals(value) = False Then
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
            If _analT7.Equals(value) = False Then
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
            If _analT8.Equals(value) = False Then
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
            If _analT9.Equals(value) = False Then
                _analT9 = value
                PropertyHasChanged("AnalT9")
            End If
        End Set
    End Property

    Public Property OfsOption() As String
        Get
            Return _ofsOption
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsOption", True)
            If value Is Nothing Then value = String.Empty
            If _ofsOption.Equals(value) = False Then
                _ofsOption = value
                PropertyHasChanged("OfsOption")
            End If
        End Set
    End Property

    Public Property OfsAccntCode() As String
        Get
            Return _ofsAccntCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAccntCode", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAccntCode.Equals(value) = False Then
                _ofsAccntCode = value
                PropertyHasChanged("OfsAccntCode")
            End If
        End Set
    End Property

    Public Property OfsDescriptn() As String
        Get
            Return _ofsDescriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsDescriptn", True)
            If value Is Nothing Then value = String.Empty
            If _ofsDescriptn.Equals(value) = False Then
                _ofsDescriptn = value
                PropertyHasChanged("OfsDescriptn")
            End If
        End Set
    End Property

    Public Property OfsConvCode() As String
        Get
            Return _ofsConvCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsConvCode", True)
            If value Is Nothing Then value = String.Empty
            If _ofsConvCode.Equals(value) = False Then
                _ofsConvCode = value
                PropertyHasChanged("OfsConvCode")
            End If
        End Set
    End Property

    Public Property OfsDC() As String
        Get
            Return _ofsDC
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsDC", True)
            If value Is Nothing Then value = String.Empty
            If _ofsDC.Equals(value) = False Then
                _ofsDC = value
                PropertyHasChanged("OfsDC")
            End If
        End Set
    End Property

    Public Property OfsAnalT0() As String
        Get
            Return _ofsAnalT0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT0", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT0.Equals(value) = False Then
                _ofsAnalT0 = value
                PropertyHasChanged("OfsAnalT0")
            End If
        End Set
    End Property

    Public Property OfsAnalT1() As String
        Get
            Return _ofsAnalT1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT1", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT1.Equals(value) = False Then
                _ofsAnalT1 = value
                PropertyHasChanged("OfsAnalT1")
            End If
        End Set
    End Property

    Public Property OfsAnalT2() As String
        Get
            Return _ofsAnalT2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT2", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT2.Equals(value) = False Then
                _ofsAnalT2 = value
                PropertyHasChanged("OfsAnalT2")
            End If
        End Set
    End Property

    Public Property OfsAnalT3() As String
        Get
            Return _ofsAnalT3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT3", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT3.Equals(value) = False Then
                _ofsAnalT3 = value
                PropertyHasChanged("OfsAnalT3")
            End If
        End Set
    End Property

    Public Property OfsAnalT4() As String
        Get
            Return _ofsAnalT4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT4", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT4.Equals(value) = False Then
                _ofsAnalT4 = value
                PropertyHasChanged("OfsAnalT4")
            End If
        End Set
    End Property

    Public Property OfsAnalT5() As String
        Get
            Return _ofsAnalT5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT5", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT5.Equals(value) = False Then
                _ofsAnalT5 = value
                PropertyHasChanged("OfsAnalT5")
            End If
        End Set
    End Property

    Public Property OfsAnalT6() As String
        Get
            Return _ofsAnalT6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT6", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT6.Equals(value) = False Then
                _ofsAnalT6 = value
                PropertyHasChanged("OfsAnalT6")
            End If
        End Set
    End Property

    Public Property OfsAnalT7() As String
        Get
            Return _ofsAnalT7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT7", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT7.Equals(value) = False Then
                _ofsAnalT7 = value
                PropertyHasChanged("OfsAnalT7")
            End If
        End Set
    End Property

    Public Property OfsAnalT8() As String
        Get
            Return _ofsAnalT8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT8", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT8.Equals(value) = False Then
                _ofsAnalT8 = value
                PropertyHasChanged("OfsAnalT8")
            End If
        End Set
    End Property

    Public Property OfsAnalT9() As String
        Get
            Return _ofsAnalT9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OfsAnalT9", True)
            If value Is Nothing Then value = String.Empty
            If _ofsAnalT9.Equals(value) = False Then
                _ofsAnalT9 = value
                PropertyHasChanged("OfsAnalT9")
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The base class uses this value as the object's identity. It is the code as held, untrimmed.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _altCode
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        ' Accepts a code string or any object whose ToString yields the code. Passing Nothing
        ' throws here, because ToString is called on it.
        Dim s As String = IDObject.ToString
        Dim Os As String = s.Trim
        ' Both sides are trimmed, so "A1 " against " A1" returns 0. The ordering follows VB's <
        ' and > on strings under the project's Option Compare setting.
        If _altCode.Trim < Os Then
            Return -1
        ElseIf _altCode.Trim > Os Then
            Return 1
        Else
            Return 0
        End If
    End Function
    'public conteent ends here

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' The rules come from the field list in the ALT class schema rather than from code, so a field
    ''' is made required, or given a pattern, in the schema.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        Dim cf As BusinessRules.ClassField
        AddSharedCommonRules()
        For Each cf In BusinessRules.ClassSchema(Of ALT)._fieldList
            ' Required fields get StringRequired at priority 0 and patterned fields get RegExMatch
            ' at priority 1, so the lower-numbered required check is evaluated first.
            If cf.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, cf.FieldName, 0)
            If String.IsNullOrEmpty(cf.RegexPattern) = False Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
            End If
        Next

        ' The base class adds its own rules after the schema-driven ones.
        MyBase.AddBusinessRules()
    End Sub

#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' The entity code is read once, here. Every later fetch, insert and delete on this
        ' instance stays with the entity that was current at construction, even if the current
        ' entity changes later. Clone copies this value as well.
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' creates a new object 
    ''' </summary>
    Public Shared Function BlankALT() As ALT
        ' Bypasses the data portal, so DataPortal_Create never runs. The code stays empty and no
        ' rules are checked up front.
        Return New ALT
    End Function

    ''' <summary>
    ''' creates a new alt object.
    ''' </summary>
    Public Shared Function NewALT(ByVal pAltCode As String) As ALT

        ' The duplicate check queries the table for the current entity. An existing code is
        ' reported as an access failure with the NOACCESS message, not as a validation error. The
        ' code is used untrimmed here; NewBO is the entry point that trims.
        If KeyDuplicated(pAltCode) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("ALT")))
        End If
        ' DataPortal_Create is marked RunLocal, so creation runs in the caller's process with no
        ' server trip.
        Return DataPortal.Create(Of ALT)(New Criteria(pAltCode))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As ALT
        ' For example, NewBO(" X1 ") creates "X1". A Nothing ID throws before any lookup.
        Dim t As String = ID.Trim
        Return NewALT(t)
    End Function

    ''' <summary>
    ''' loads an existing alt object
    ''' </summary>
    Public Shared Function GetALT(ByVal pAltCode As String) As ALT
        ' When no row matches, the fetch loop never runs, and an object with an empty code and
        ' empty fields comes back instead of an exception. Callers that must tell the two cases
        ' apart can test AltCode for empty.
        Return DataPortal.Fetch(Of ALT)(New Criteria(pAltCode))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As ALT
        ' Trims the ID before the exact-match query in DataPortal_Fetch. A Nothing ID throws here.
        Dim t As String = ID.Trim
        Return GetALT(t)
    End Function

    ''' <summary>
    ''' deletes an Alt with a specific id.
    ''' </summary>
    Public Shared Sub DeleteALT(ByVal pAltCode As String)
        ' Deletes straight from the table through the criteria DataPortal_Delete, without loading
        ' the object first. The code is not trimmed. A code with no row deletes nothing and raises
        ' no error.
        DataPortal.Delete(New Criteria(pAltCode))
    End Sub

    ''' <summary>
    ''' saves the object
    ''' </summary>
    Public Overloads Overrides Function Save() As ALT
        ' A save with no changes is refused with NOTDIRTY rather than passing as a silent no-op.
        If Not Me.IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        ' IsSavable also requires the object to be valid, so any broken schema rule stops the save
        ' here with the INVALID message.
        If Not Me.IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("ALT")))
        End If

        ' ApplyEdit commits any open edit level first, because the base Save refuses an object
        ' that is still being edited.
        ApplyEdit()
        ' The list cache is cleared here, before the write. On the server it is cleared again
        ' after the data portal call completes.
        ALTInfoList.InvalidateCache()
        ' The base Save chooses DataPortal_Insert, DataPortal_Update or DataPortal_DeleteSelf from
        ' IsNew and IsDeleted. It returns a new instance, and callers must keep that instance.
        Return MyBase.Save()
    End Function

    Public Function CloneALT(ByVal ID As String) As ALT
        ' Clone makes a full copy through the base class, including _DTB, so the copy belongs to
        ' the source's entity whatever the current entity is now.
        Dim cm As ALT = Me.Clone
        Dim t As String = ID.Trim
        ' The new code is checked for duplicates under the copy's entity. Because saving goes
        ' through the insert-or-update procedure, a row already holding this code would be
        ' written over.
        Dim cmd As New ExistsCommand(t)
        ' The command's constructor picks up the current entity. Replacing it with the copy's
        ' entity makes the duplicate check look where the copy will be saved.
        cmd._DTB = cm._DTB
        If DataPortal.Execute(cmd).Exists Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("ALT")))
        End If
        cm._altCode = t
        ' MarkNew makes the copy new and dirty, so its first Save goes to DataPortal_Insert.
        ' Nothing is saved here; the caller must call Save on the returned object.
        cm.MarkNew()
        ' Commits any edit level carried over from the source, so the copy can be saved directly.
        cm.ApplyEdit()
        Return cm
    End Function

#Region " Data Access "


    ''' <summary>
    ''' CheckRules runs every rule at once, so required fields show as broken on the new, still
    ''' empty object before the user edits anything.
    ''' </summary>
    <RunLocal()> Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _altCode = criteria._altCode
        ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        With criteria
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                ' CompareTo(...) = 0 becomes SQL equality, so the code must match KEY_FIELDS
                ' exactly as stored. The criteria value is not trimmed here.
                Dim qry = From _ALT In ctx.DataContext.velvatix_RFMSCs Where _
                    _ALT.VELVATIX_DB.CompareTo(_DTB) = 0 And _
                    _ALT.VELVATIX_TB.CompareTo(zx) = 0 And _
                    _ALT.KEY_FIELDS.CompareTo(criteria._altCode) = 0 _
                    Select _ALT

            ' Normally this finds one row. If several match, each overwrites the fields and the
            ' last one read wins.
            For Each _ALT In qry
                ' Trailing padding on PSM_DATA is dropped before unpacking. Each GetSubData call
                ' pulls one named field out of hold according to the schema.
                Dim hold As String = _ALT.PSM_DATA.TrimEnd
                ' The key is taken from the row's KEY_FIELDS, trimmed, not from the criteria.
                _altCode = _ALT.KEY_FIELDS.Trim
                _reverse = BusinessRules.ClassSchema(Of ALT).GetSubData("_reverse", hold).Trim
                _comments = BusinessRules.ClassSchema(Of ALT).GetSubData("_comments", hold).Trim
                _updated = BusinessRules.ClassSchema(Of ALT).GetSubData("_updated", hold).Trim
                _accntCode = BusinessRules.ClassSchema(Of ALT).GetSubData("_accntCode", hold).Trim
                ' TrimEnd keeps leading spaces in the description. Most other fields lose them
                ' because they are fully trimmed.
                _descriptn = BusinessRules.ClassSchema(Of ALT).GetSubData("_descriptn", hold).TrimEnd
                _amount = BusinessRules.ClassSchema(Of ALT).GetSubData("_amount", hold).Trim
                _otherAmt = BusinessRules.ClassSchema(Of ALT).GetSubData("_otherAmt", hold).Trim
                _convCode = BusinessRules.ClassSchema(Of ALT).GetSubData("_convCode", hold).Trim
                _dC = BusinessRules.ClassSchema(Of ALT).GetSubData("_dC", hold).Trim
                _analT0 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT0", hold).Trim
                _analT1 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT1", hold).Trim
                _analT2 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT2", hold).Trim
                _analT3 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT3", hold).Trim
                _analT4 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT4", hold).Trim
                _analT5 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT5", hold).Trim
                _analT6 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT6", hold).Trim
                _analT7 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT7", hold).Trim
                _analT8 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT8", hold).Trim
                _analT9 = BusinessRules.ClassSchema(Of ALT).GetSubData("_analT9", hold).Trim
                _ofsOption = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsOption", hold).Trim
                _ofsAccntCode = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAccntCode", hold).Trim
                _ofsDescriptn = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsDescriptn", hold).Trim
                _ofsConvCode = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsConvCode", hold).Trim
                ' Like the description, OfsDC is read with TrimEnd, so any leading spaces survive,
                ' whereas DC is fully trimmed.
                _ofsDC = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsDC", hold).TrimEnd
                _ofsAnalT0 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT0", hold).Trim
                _ofsAnalT1 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT1", hold).Trim
                _ofsAnalT2 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT2", hold).Trim
                _ofsAnalT3 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT3", hold).Trim
                _ofsAnalT4 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT4", hold).Trim
                _ofsAnalT5 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT5", hold).Trim
                _ofsAnalT6 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT6", hold).Trim
                _ofsAnalT7 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT7", hold).Trim
                _ofsAnalT8 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT8", hold).Trim
                _ofsAnalT9 = BusinessRules.ClassSchema(Of ALT).GetSubData("_ofsAnalT9", hold).Trim
            Next
            End Using
        End With
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        ' Runs for new and changed objects alike, because the stored procedure decides between
        ' insert and update by key.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' hold starts as the plain code, and SetSubData then writes the code into it by the
            ' schema's rule for _altCode. That result, not _altCode itself, is sent as the key.
            Dim hold As String = _altCode
            ' SetSubData places each field into DataString under its schema name. DataPortal_Fetch
            ' reads the fields back by name, so both lists must name the same fields.
            Dim DataString As String = String.Empty
            BusinessRules.ClassSchema(Of ALT).SetSubData("_altCode", _altCode, hold)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_reverse", _reverse, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_comments", _comments, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_updated", _updated, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_accntCode", _accntCode, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_descriptn", _descriptn, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_amount", _amount, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_otherAmt", _otherAmt, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_convCode", _convCode, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_dC", _dC, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT0", _analT0, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT1", _analT1, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT2", _analT2, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT3", _analT3, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT4", _analT4, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT5", _analT5, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT6", _analT6, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT7", _analT7, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT8", _analT8, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_analT9", _analT9, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsOption", _ofsOption, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAccntCode", _ofsAccntCode, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsDescriptn", _ofsDescriptn, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsConvCode", _ofsConvCode, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsDC", _ofsDC, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT0", _ofsAnalT0, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT1", _ofsAnalT1, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT2", _ofsAnalT2, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT3", _ofsAnalT3, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT4", _ofsAnalT4, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT5", _ofsAnalT5, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT6", _ofsAnalT6, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT7", _ofsAnalT7, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT8", _ofsAnalT8, DataString)
            BusinessRules.ClassSchema(Of ALT).SetSubData("_ofsAnalT9", _ofsAnalT9, DataString)
            ' The arguments are the entity, the tag, the key, an empty fourth value, today's date
            ' passed through ToSunDate, and the packed data. The procedure call runs immediately,
            ' so no SubmitChanges is needed.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, zx, hold, "", Today.ToSunDate, DataString)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Update reuses the insert path because the procedure handles both cases.
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' self deletion.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Reuses the criteria delete with this object's current code. Because _DTB is an instance
        ' field, the delete stays within this object's entity.
        DataPortal_Delete(New Criteria(_altCode))
    End Sub

    ''' <summary>
    ''' deletes an object with a specific id
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        ' Serves both DeleteALT, on a fresh instance whose entity comes from the constructor, and
        ' DataPortal_DeleteSelf.
        With criteria
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim qry = From _ALT In ctx.DataContext.velvatix_RFMSCs Where _
                    _ALT.VELVATIX_DB.CompareTo(_DTB) = 0 And _
                    _ALT.VELVATIX_TB.CompareTo(zx) = 0 And _
                    _ALT.KEY_FIELDS.CompareTo(criteria._altCode) = 0 _
                    Select _ALT
                ' DeleteAllOnSubmit queues every matching row, so all rows sharing this code under
                ' the entity and tag are removed. SubmitChanges sends the deletes in one call.
                ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(qry)
                ctx.DataContext.SubmitChanges()
            End Using
        End With
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Runs after each data portal call on this object, including create and fetch. The cache
        ' is cleared only when the call executes on the server.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            ALTInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#End Region

#Region " SharedMethods "

#Region " Exists / Duplicate "

    ''' <summary>
    ''' Answers from the cached ALTInfoList rather than the table, using the code untrimmed. The
    ''' matching info item it finds is discarded.
    ''' </summary>
    Public Overloads Shared Function Exists(ByVal pAltCode As String) As Boolean
        Dim t As String = pAltCode
        Dim info As ALTInfo = Nothing
        Return ALTInfoList.ContainsCode(t, info)
    End Function

    Public Overloads Shared Function KeyDuplicated(ByVal pAltCode As String) As Boolean
        ' Queries the table now for the current entity, so unlike Exists it does not depend on the
        ' cache.
        Dim result As ExistsCommand = DataPortal.Execute(New ExistsCommand(pAltCode))
        Return result.Exists
    End Function

#End Region

#End Region

    ''' <summary>
    ''' The generic interface's clone hook: CloneALT trims newId and rejects a code already in the
    ''' table.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return CloneALT(newId)
    End Function

    ''' <summary>
    ''' An instance wrapper around the shared GetBO, reached through the IGenPartObject
    ''' implementation below. It loads a new object and leaves this instance untouched.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Private, so this GetBO can be reached only through an IGenPartObject reference.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        ' Returns the shared StandardReferenceCommands array from the helper library.
        Return velvatix.Helper.Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        ' Returns the namespace-qualified type name.
        Return GetType(ALT).ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        ' Passes the full type name through Leaf.
        Return GetType(ALT).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        ' The list for generic query screens comes from ALTInfoList, the same class whose cache
        ' Save clears.
        Return ALTInfoList.GetALTInfoList
    End Function


#Region " Criteria "

    ''' <summary>
    ''' Serializable so it can cross the data portal. It carries the code exactly as given,
    ''' untrimmed and with no entity, because the entity comes from the receiving object's _DTB.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _altCode As String = String.Empty

        Public Sub New(ByVal pAltCode As String)
            _altCode = pAltCode
        End Sub
    End Class

#End Region

#Region " ExistsCommand "

    ''' <summary>
    ''' Runs the duplicate query through the data portal. It is serializable so mExists can travel
    ''' back to the caller after execution.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Public so CloneALT can replace the entity taken by the constructor with the copy's
        ''' entity.
        ''' </summary>
        Public _DTB As String = String.Empty
        Public _altCode As String = String.Empty
        Private mExists As Boolean

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(ByVal pAltCode As String)
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
            _altCode = pAltCode
        End Sub

        ''' <summary>
        ''' Uses the same three-part filter as DataPortal_Fetch and DataPortal_Delete, so anything
        ''' this finds is exactly what a fetch or delete would touch.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim qry = From _row In ctx.DataContext.velvatix_RFMSCs Where _
                    _row.VELVATIX_DB.CompareTo(_DTB) = 0 And _
                    _row.VELVATIX_TB.CompareTo(zx) = 0 And _
                    _row.KEY_FIELDS.CompareTo(_altCode) = 0 _
                    Select _row

                ' Count becomes a SQL COUNT, and one matching row or many both count as existing.
                mExists = qry.Count > 0
            End Using
        End Sub

    End Class

#End Region

End Class

End Namespace
