' Defines a CSLA editable business object that keeps one record per code in the shared
' velvatix_RFMSCs table. Rows are keyed by the entity code captured at construction (_DTB), the
' constant bcm and the trimmed code. QdId goes in the LOOKUP column and every other property is
' serialized as XML in PSM_DATA. Factory methods go through DataPortal to the DataPortal_Create,
' Fetch and Delete handlers. Save checks state, invalidates the TMRInfoList cache and lets the
' base class dispatch to Insert or Update, and both send the same stored procedure call.
' Validation requires the code and QdId and checks SourceLDG against the ledgers of SourceDTB.
Option Strict On
Option Explicit On

Imports System
Imports System.Xml.Linq

Imports Csla
Imports Csla.Validation

Imports velvatix.Helper
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.PS
Imports velvatix.BO.LA

Namespace TM
<Serializable()>
Public Class TMR
    Inherits BusinessBase(Of TMR)
    Implements velvatix.Helper.IGenPartObject
    Implements IComparable

#Region " Properties "

    ''' <summary>
    ''' The record's identity and primary key. It has no setter and is assigned only in
    ''' DataPortal_Create, DataPortal_Fetch and CloneTMR, so a code can change only by cloning.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property TmrCode() As String
        Get
            Return _tmrCode
        End Get
    End Property

    ''' <summary>
    ''' Value written to and filtered on the VELVATIX_TB column. It keeps this type's rows apart
    ''' from other row types in the same shared table, and fetch, insert, delete and ExistsCommand
    ''' all use it.
    ''' </summary>
    Private Const bcm As String = "TMR"
    ''' <summary>
    ''' Entity code read from the current context in the constructor. It is later used as the
    ''' VELVATIX_DB filter and as the first stored procedure argument, so an object stays bound to
    ''' the entity current when it was built, even if the context changes afterwards.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _tmrCode As String = String.Empty
    Private _qdId As String = String.Empty

    ''' <summary>
    ''' The setters below share one pattern. CanWriteProperty is called with True so a denied write
    ''' raises an exception, Nothing becomes an empty string so the field is never null, and
    ''' PropertyHasChanged runs only on a real change, which marks the object dirty and rechecks
    ''' that property's rules.
    ''' </summary>
    Public Property QdId() As String
        Get
            Return _qdId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("QdId", True)
            If value Is Nothing Then value = String.Empty
            If Not _qdId.Equals(value) Then
                _qdId = value
                PropertyHasChanged("QdId")
            End If
        End Set
    End Property

    Private _sourceLDG As String = String.Empty

    ''' <summary>
    ''' Unlike the other setters this one skips CanWriteProperty, and a change reruns
    ''' ValidSourceLDG. The value "A" and the empty string always pass that rule.
    ''' </summary>
    Public Property SourceLDG() As String
        Get
            Return _sourceLDG
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _sourceLDG.Equals(value) Then
                _sourceLDG = value
                PropertyHasChanged("SourceLDG")
            End If
        End Set
    End Property

    Private _sourceDTB As String = String.Empty

    ''' <summary>
    ''' A change here also reruns the SourceLDG rule, because AddSharedCommonRules registers
    ''' SourceLDG as dependant on SourceDTB.
    ''' </summary>
    Public Property SourceDTB() As String
        Get
            Return _sourceDTB
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _sourceDTB.Equals(value) Then
                _sourceDTB = value
                PropertyHasChanged("SourceDTB")
            End If
        End Set
    End Property

    Private _period As String = String.Empty

    Public Property Period() As String
        Get
            Return _period
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Period", True)
            If value Is Nothing Then value = String.Empty
            If Not _period.Equals(value) Then
                _period = value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dates are kept as plain strings and go into the XML unparsed, so no format is enforced here.
    ''' </summary>
    Private _transDate As String = String.Empty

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

    Private _treference As String = String.Empty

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

    Private _dueDate As String = String.Empty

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

    Private _accntCode As String = String.Empty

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

    Private _descriptn As String = String.Empty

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
    ''' Kept as a string like every other field, so nothing checks that it is numeric before saving.
    ''' </summary>
    Private _factor As String = String.Empty

    Public Property Factor() As String
        Get
            Return _factor
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Factor", True)
            If value Is Nothing Then value = String.Empty
            If Not _factor.Equals(value) Then
                _factor = value
                PropertyHasChanged("Factor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AnalT0 through AnalT9 are ten free-form strings, each stored in an XML element with the same
    ''' name as its field.
    ''' </summary>
    Private _analT0 As String = String.Empty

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

    Private _analT1 As String = String.Empty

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

    Private _analT2 As String = String.Empty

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

    Private _analT3 As String = String.Empty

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

    Private _analT4 As String = String.Empty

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

    Private _analT5 As String = String.Empty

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

    Private _analT6 As String = String.Empty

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

    Private _analT7 As String = String.Empty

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

    Private _analT8 As String = String.Empty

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

    Private _analT9 As String = String.Empty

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

    Private _ratioFilter As String = String.Empty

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

    Private _comments As String = String.Empty

    Public Property Comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Comments", True)
            If value Is Nothing Then value = String.Empty
            If Not _comments.Equals(value) Then
                _comments = value
                PropertyHasChanged("Comments")
            End If
        End Set
    End Property

#End Region

#Region " Base Overrides "

    ''' <summary>
    ''' CSLA's BusinessBase uses this value as the object's identity, so two instances with the same
    ''' code count as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _tmrCode

    End Function

    ''' <summary>
    ''' Both sides are trimmed before VB's string comparison operators are applied. For example "A1
    ''' " against "A1" gives 0, and "A1" against "B" gives -1. The argument is turned into text with
    ''' ToString, so the result depends on what that argument's ToString returns.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        Dim cp As String = IDObject.ToString()
        Dim cp2 As String = cp.Trim()

        If _tmrCode.Trim() < cp2 Then
            Return -1
        ElseIf _tmrCode.Trim() > cp2 Then
            Return 1
        Else
            Return 0
        End If

    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' An empty SourceDTB passes. Any other value is decided by DBInfoList.ContainsCode, which
    ''' receives the target and the rule args so that it can report its own result.
    ''' </summary>
    Private Shared Function ValidSourceDTB( _
        ByVal Target As Object, _
        ByVal e As Validation.RuleArgs) As Boolean

        Dim target1 As TMR = DirectCast(Target, TMR)
        If String.IsNullOrEmpty(target1._sourceDTB) Then Return True

        Dim valid As Boolean = DBInfoList.ContainsCode(Target, e)
        Return valid

    End Function

    ''' <summary>
    ''' SourceLDG passes when it is empty or "A". With no SourceDTB it is checked through
    ''' BDInfoList.ContainsCode. Otherwise it must appear among the ledger codes of that entity. For
    ''' example, SourceDTB "X1" with SourceLDG "B" missing from X1's list fails with the formatted
    ''' description.
    ''' </summary>
    Private Shared Function ValidSourceLDG( _
        ByVal Target As Object, _
        ByVal e As Validation.RuleArgs) As Boolean

        Dim target1 As TMR = DirectCast(Target, TMR)

        Dim sourceLDG As String = target1._sourceLDG
        If String.IsNullOrEmpty(sourceLDG) Then Return True
        If sourceLDG = "A" Then Return True

        Dim DTB As String
        DTB = StrUtilities.Nz(target1._sourceDTB, Context.velvatixContext.CurrentBECode())

        If String.IsNullOrEmpty(target1._sourceDTB) Then
            Dim valid As Boolean = BDInfoList.ContainsCode(Target, e)
            Return valid
        End If

        Dim info As BDInfoList = BDInfoList.GetBDInfoListOfEntity(target1._sourceDTB)
        ' The codes are projected and matched by plain string equality, so case and padding must
        ' agree exactly.
        Dim ldgList As IEnumerable(Of String) = From a In info Select a.Code
        If Not ldgList.Contains(target1._sourceLDG) Then
            e.Description = String.Format("Business Entity {0} doesn't have budget ledger {1}", target1._sourceDTB, target1._sourceLDG)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Registers StringRequired for TmrCode and QdId plus the two custom rules. The
    ''' dependant-property call with True links SourceDTB and SourceLDG both ways, so editing either
    ''' one rechecks the other.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "TmrCode")
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, "QdId")
        ValidationRules.AddRule(AddressOf ValidSourceLDG, "SourceLDG")
        ValidationRules.AddRule(AddressOf ValidSourceDTB, "SourceDTB")
        ValidationRules.AddDependantProperty("SourceDTB", "SourceLDG", True)
    End Sub

    ''' <summary>
    ''' Called by CSLA while the object is being set up. The shared rules are added first, and then
    ''' the base class adds its own.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub


#End Region

#Region " Constructors "

    ''' <summary>
    ''' The private constructor forces creation through the factories or DataPortal. It also fixes
    ''' the entity code for every later database call this instance makes.
    ''' </summary>
    Private Sub New()

        _DTB = Context.velvatixContext.CurrentBECode()

    End Sub

#End Region

#Region " Factory Methods "

    ''' -------------------------------------------------------- ''' 
    ''' Returns a new blank object.
    ''' ''' -------------------------------------------------------- ''' 
    Public Shared Function BlankTMR() As TMR
        ' Skips DataPortal_Create, so no code is assigned and no rules are checked until a
        ' property change triggers them.
        Return New TMR()
    End Function

    ''' <summary>
    ''' Checks the database through ExistsCommand before creating anything. If the code already
    ''' exists under the current entity, it throws a SecurityException built from the localized
    ''' NOACCESS text. Otherwise DataPortal.Create runs DataPortal_Create locally because that
    ''' handler is marked RunLocal.
    ''' </summary>
    Public Shared Function NewTMR(ByVal pTmrCode As String) As TMR

        If KeyDuplicated(pTmrCode) Then
            Throw New System.Security.SecurityException( _
                String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("TMR")))
        End If

        Return DataPortal.Create(Of TMR)(New TMR.Criteria(pTmrCode))

    End Function


    ''' -------------------------------------------------------- ''' 
    ''' Interface Method
    ''' ''' -------------------------------------------------------- ''' 
    Public Shared Function NewBO(ByVal ID As String) As TMR
        ' Trims the ID before passing it on, because NewTMR and the Criteria object use the code
        ' exactly as given.
        Dim _ID As String = ID.Trim()
        Return NewTMR(_ID)
    End Function


    ''' -------------------------------------------------------- ''' 
    ''' Returns an object from the database, based on the
    ''' Criteria
    ''' ''' -------------------------------------------------------- ''' 
    Public Shared Function GetTMR(ByVal pTmrCode As String) As TMR

        ' If no row matches, the fetch loop never runs, so the returned object keeps an empty code
        ' and empty fields instead of raising an error.
        Return DataPortal.Fetch(Of TMR)(New TMR.Criteria(pTmrCode))

    End Function



    ''' -------------------------------------------------------- ''' 
    ''' Interface Method
    ''' ''' -------------------------------------------------------- ''' 
    Public Shared Function GetBO(ByVal ID As String) As TMR
        ' Trims here too, because the fetch query compares KEY_FIELDS with the untrimmed code from
        ' the criteria.
        Dim _ID As String = ID.Trim()
        Return GetTMR(_ID)
    End Function

    ''' -------------------------------------------------------- ''' 
    ''' Deletes the object from database.
    ''' ''' -------------------------------------------------------- ''' 
    Public Shared Sub DeleteTMR(ByVal pTmrCode As String)

        ' The code is not trimmed here, and the delete runs under the entity captured by the TMR
        ' that DataPortal builds for the call.
        DataPortal.Delete(New TMR.Criteria(pTmrCode))

    End Sub

#End Region

#Region " Save Override "
    '''<summary>
    ''' This is the Save command which is defined for each 
    ''' Child-Object
    '''</summary>
    Public Overloads Overrides Function Save() As TMR
        ' The steps run in order: reject a clean object, then reject one that is invalid or busy,
        ' then commit any pending edit level with ApplyEdit, then drop the cached info list. Only
        ' after that does the base Save choose Insert or Update from IsNew.
        If Not IsDirty Then
            Throw New Validation.ValidationException(velvatix.Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("TMR")))
        End If
        ApplyEdit()
        TMRInfoList.InvalidateCache()

        Return MyBase.Save()

    End Function

#End Region
#Region "Clone "

    ''' -------------------------------------------------------- ''' 
    ''' Create new BO Base on existing BO
    ''' ''' -------------------------------------------------------- ''' 
    Public Function CloneTMR(ByVal ID As String) As TMR

        ' MyBase.Clone makes a deep copy through serialization. The copy gets the trimmed new code
        ' and MarkNew, so its save goes to DataPortal_Insert. Its rules are rechecked, so an empty
        ' new code shows up as broken, and ApplyEdit settles its edit state before it is returned.
        Dim zdoc As TMR = MyBase.Clone()
        Dim _ID As String = ID.Trim()
        zdoc._tmrCode = _ID
        zdoc.MarkNew()
        zdoc.ValidationRules.CheckRules()
        zdoc.ApplyEdit()
        Return zdoc
    End Function

#End Region
#Region " Data Access "

    <Serializable()> _
    Private Class Criteria

        ''' <summary>
        ''' Carries only the code. The entity filter comes from the _DTB of the object handling the
        ''' call.
        ''' </summary>
        Public _tmrCode As String = String.Empty
        Public Sub New(ByVal pTmrCode As String)
            _tmrCode = pTmrCode
        End Sub

    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the caller's side. Rules are checked right after the code is set,
    ''' so a new object starts with a broken QdId rule until QdId is filled.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create( _
        ByVal criteria As Criteria)

        _tmrCode = criteria._tmrCode
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Matches the entity, bcm and the exact code, and Exit For means only the first matching row
    ''' is used. Code and QdId come from columns and are trimmed. The remaining fields are read from
    ''' XML by element name, so element order does not matter.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx As ContextManager(Of REF_DATADataContext) = _
            ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim lst = From _TMR In ctx.DataContext.velvatix_RFMSCs _
                        Where _TMR.VELVATIX_DB = _DTB _
                        AndAlso _TMR.VELVATIX_TB = bcm _
                        AndAlso _TMR.KEY_FIELDS = criteria._tmrCode

            For Each _TMR In lst
                _tmrCode = _TMR.KEY_FIELDS.Trim()
                _qdId = _TMR.LOOKUP.Trim()
                Dim xmlStr As String = _TMR.PSM_DATA
                ' If PSM_DATA fails to parse, every XML-backed field stays empty. If an element is
                ' missing, its Value is Nothing and Trim throws. The exception is caught, so
                ' fields read before the missing one are set and the rest stay empty. For example,
                ' a missing _factor element leaves _factor and everything after it empty.
                Try
                    Dim xmlNode As XElement = XElement.Parse(xmlStr)

                    _period = xmlNode.<_period>.Value().Trim()
                    _transDate = xmlNode.<_transDate>.Value().Trim()
                    _treference = xmlNode.<_treference>.Value().Trim()
                    _dueDate = xmlNode.<_dueDate>.Value().Trim()
                    _accntCode = xmlNode.<_accntCode>.Value().Trim()
                    _descriptn = xmlNode.<_descriptn>.Value().Trim()
                    _factor = xmlNode.<_factor>.Value().Trim()
                    _analT0 = xmlNode.<_analT0>.Value().Trim()
                    _analT1 = xmlNode.<_analT1>.Value().Trim()
                    _analT2 = xmlNode.<_analT2>.Value().Trim()
                    _analT3 = xmlNode.<_analT3>.Value().Trim()
                    _analT4 = xmlNode.<_analT4>.Value().Trim()
                    _analT5 = xmlNode.<_analT5>.Value().Trim()
                    _analT6 = xmlNode.<_analT6>.Value().Trim()
                    _analT7 = xmlNode.<_analT7>.Value().Trim()
                    _analT8 = xmlNode.<_analT8>.Value().Trim()
                    _analT9 = xmlNode.<_analT9>.Value().Trim()
                    _ratioFilter = xmlNode.<_ratioFilter>.Value().Trim()
                    _comments = xmlNode.<_comments>.Value().Trim()
                    _sourceLDG = xmlNode.<_sourceLDG>.Value().Trim()
                    _sourceDTB = xmlNode.<_sourceDTB>.Value().Trim()
                Catch ex As System.Exception
                End Try

                Exit For
            Next

        End Using

    End Sub

    ''' <summary>
    ''' Builds one XML element per property. VB XML literals escape the embedded text, so values
    ''' containing markup characters round-trip through DataPortal_Fetch.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using ctx As ContextManager(Of REF_DATADataContext) = _
              ContextManager(Of REF_DATADataContext).GetDataContext()

            '1. Prepare the QD XElement which contain all the property of the object
            Dim xmlT As XElement
            xmlT = <TMR>
                       <_period><%= _period %></_period>
                       <_transDate><%= _transDate %></_transDate>
                       <_treference><%= _treference %></_treference>
                       <_dueDate><%= _dueDate %></_dueDate>
                       <_accntCode><%= _accntCode %></_accntCode>
                       <_descriptn><%= _descriptn %></_descriptn>
                       <_factor><%= _factor %></_factor>
                       <_analT0><%= _analT0 %></_analT0>
                       <_analT1><%= _analT1 %></_analT1>
                       <_analT2><%= _analT2 %></_analT2>
                       <_analT3><%= _analT3 %></_analT3>
                       <_analT4><%= _analT4 %></_analT4>
                       <_analT5><%= _analT5 %></_analT5>
                       <_analT6><%= _analT6 %></_analT6>
                       <_analT7><%= _analT7 %></_analT7>
                       <_analT8><%= _analT8 %></_analT8>
                       <_analT9><%= _analT9 %></_analT9>
                       <_ratioFilter><%= _ratioFilter %></_ratioFilter>
                       <_comments><%= _comments %></_comments>
                       <_sourceDTB><%= _sourceDTB %></_sourceDTB>
                       <_sourceLDG><%= _sourceLDG %></_sourceLDG>
                   </TMR>

            '2. Do commit to the data base by store procedure.
            Dim strXML As String = xmlT.ToString()

            ' Sends the entity, bcm, code, QdId, today's date converted by spcExtensions.ToSunDate
            ' and CStr, and the XML string. The fetch query reads these back from VELVATIX_DB,
            ' VELVATIX_TB, KEY_FIELDS, LOOKUP and PSM_DATA.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate( _
                          _DTB, _
                          bcm, _
                          _tmrCode, _
                          _qdId, _
                          CStr(spcExtensions.ToSunDate(Today())), _
                          strXML)

        End Using

    End Sub

    ''' <summary>
    ''' Sends exactly the same stored procedure call as an insert, so saving an existing object
    ''' rewrites its row through that one call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()

        DataPortal_Insert()

    End Sub

    ''' <summary>
    ''' Deletes by the object's current code under its own captured entity.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()

        DataPortal_Delete(New Criteria(_tmrCode))

    End Sub

    ''' <summary>
    ''' Queues every row with the matching entity, bcm and code for deletion and submits them
    ''' together in one LINQ to SQL SubmitChanges. If nothing matches, nothing is removed and no
    ''' error is raised.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using ctx As ContextManager(Of REF_DATADataContext) = _
            ContextManager(Of REF_DATADataContext).GetDataContext()

            Dim lst = From _TMR In ctx.DataContext.velvatix_RFMSCs _
                         Where _TMR.VELVATIX_DB = _DTB _
                         AndAlso _TMR.VELVATIX_TB = bcm _
                         AndAlso _TMR.KEY_FIELDS = criteria._tmrCode
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(lst)
            ctx.DataContext.SubmitChanges()

        End Using

    End Sub

    ''' <summary>
    ''' Runs after every DataPortal operation. It clears the list cache only on the server side,
    ''' which covers deletes and creates that never pass through Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Invalidate the Cache if it is run on server
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            TMRInfoList.InvalidateCache()
        End If
    End Sub


#Region "Exist and KeyDuplicated"

    ''' <summary>
    ''' Answers from the cached TMRInfoList rather than the database, and the matching info item is
    ''' discarded. KeyDuplicated queries the table directly instead.
    ''' </summary>
    Public Shared Function Exists(ByVal pTmrCode As String) As Boolean
        Dim field As String = pTmrCode
        Dim info As TMRInfo = Nothing
        Dim tested As Boolean = TMRInfoList.ContainsCode(field, info)
        Return tested
    End Function

    ''' <summary>
    ''' Runs ExistsCommand through DataPortal, so the row count is taken wherever the data portal
    ''' executes, and returns its flag.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pTmrCode As String) As Boolean
        Dim cmd As ExistsCommand = _
          DataPortal.Execute(New ExistsCommand(pTmrCode))

        Return cmd.Exists

    End Function

#End Region

#End Region

#Region " Child Copy "

#Region " ExistsCommand "

    ''' <summary>
    ''' The entity code is captured when the command is constructed and travels with it through
    ''' DataPortal. The check therefore uses the caller's current entity, not a context on the
    ''' executing side.
    ''' </summary>
    <Serializable()> Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty
        Public _tmrCode As String = String.Empty

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(ByVal pTmrCode As String)
            _DTB = Context.velvatixContext.CurrentBECode()
            _tmrCode = pTmrCode
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using ctx As ContextManager(Of REF_DATADataContext) = _
                 ContextManager(Of REF_DATADataContext).GetDataContext()
                ' True when at least one row matches the entity, bcm and the exact, untrimmed
                ' code.
                mExists = (From _row In ctx.DataContext.velvatix_RFMSCs _
                            Where _row.VELVATIX_DB = _DTB _
                            AndAlso _row.VELVATIX_TB = bcm _
                            AndAlso _row.KEY_FIELDS = _tmrCode).Count > 0
            End Using
        End Sub
    End Class


#End Region


#End Region


#Region " IGenPartObject Interface Members "

    ''' <summary>
    ''' The interface cloning entry point. It delegates to CloneTMR, which trims the ID.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return CloneTMR(newId)
    End Function

    ''' <summary>
    ''' Delegates to the shared GetBO, so the ID is trimmed before the fetch.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Starts from the standard reference command list and appends "|" and "Test" after it, so the
    ''' standard commands keep their positions.
    ''' </summary>
    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Dim rs = velvatix.Helper.Action.StandardReferenceCommands()
        Dim cmds = rs.ToList()
        cmds.Add("|")
        cmds.Add("Test") ' Command Test Here
        Return cmds.ToArray()
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        ' Returns the namespace-qualified type name. myName below passes that same string through
        ' the Leaf extension.
        Return GetType(TMR).ToString()
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(TMR).ToString().Leaf()
    End Function

    ''' <summary>
    ''' Returns the info list from TMRInfoList, the same source Exists uses for its lookups.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return TMRInfoList.GetTMRInfoList()
    End Function

#End Region
#Region "QD related code "
    ''' <summary>
    ''' Cache for MyQD. It is not part of the stored XML and is refreshed based on QdId.
    ''' </summary>
    Private _qd As QD = Nothing
    ''' <summary>
    ''' The found QD is cached and fetched again while nothing is cached, the cached one has an
    ''' empty QdId or its QdId differs from QdId.
    ''' </summary>
    Public Function MyQD() As QD
        Try
            ' If QdId is empty, GetQD is called with an empty string, and any exception leaves the
            ' cache as Nothing, so callers must handle a Nothing result.
            If _qd Is Nothing OrElse String.IsNullOrEmpty(_qd.QdId) OrElse _qd.QdId <> _qdId Then
                ' Get new one only if not have been search before
                _qd = QD.GetQD(_qdId)
            End If
        Catch ex As Exception
            ' Just return nothing. So GUI will take it the opposite way
            _qd = Nothing
        End Try
        Return _qd
    End Function

#End Region
End Class
End Namespace
