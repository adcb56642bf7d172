' Holds fifteen caption strings (ten CerExtDesc and five EquExtDate) for the current business
' entity as a CSLA business object. They are stored as one compressed XML record in
' velvatix_RFMSCs, tagged with the "ZEL" table code. GetLBL fetches that record and parses its
' attributes into the backing fields. NewEAMLabels creates an object only when no record exists
' yet for the entity. Save sends both new and existing objects through one insert-or-update stored
' call. The entity code is captured at construction and keys every read, write and existence
' check.
Option Strict Off
Option Explicit On

Imports Csla
Imports Csla.Validation
Imports velvatix.Helper.Context
Imports velvatix.Helper.Context.velvatixContext
Imports System.ComponentModel
Imports velvatix.Helper.Compressor
Imports velvatix.Helper.spcExtensions
Imports velvatix.Helper.SatResourceProxy
Imports System.Xml
Imports System.Xml.Schema
Imports velvatix.Helper
Imports System.Xml.Linq
Imports System.Transactions

Namespace EAM
<Serializable()> _
Public Class EAMLAB
    Inherits Csla.BusinessBase(Of EAMLAB)
    Implements IGenPartObject, IComparable

    ''' <summary>
    ''' Entity code taken from velvatixContext when the object is built; fetch matches it against
    ''' both VELVATIX_DB and KEY_FIELDS, and insert passes it twice, so one record exists per
    ''' entity.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Table tag that separates these caption records from other rows in velvatix_RFMSCs; fetch,
    ''' insert and ExistsCommand all filter or write with it.
    ''' </summary>
    Public Const ZEL As String = "ZEL"

#Region "Business Properties and Methods"

#Region " Properties "

    Private _cerExtDesc0 As String = String.Empty
    Public Property CerExtDesc0() As String
        Get
            Return _cerExtDesc0
        End Get
        Set(ByVal value As String)
            ' Passing True makes CSLA throw when the current user may not write this property.
            ' Converting Nothing to empty keeps the backing field non-null, so the Equals call
            ' never runs on Nothing. Change notification fires only for a real difference, so
            ' assigning the same text leaves IsDirty untouched.
            CanWriteProperty("CerExtDesc0", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc0.Equals(value) Then
                _cerExtDesc0 = value
                PropertyHasChanged("CerExtDesc0")
            End If
        End Set
    End Property
    Private _cerExtDesc1 As String = String.Empty
    Public Property CerExtDesc1() As String
        Get
            Return _cerExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc1.Equals(value) Then
                _cerExtDesc1 = value
                PropertyHasChanged("CerExtDesc1")
            End If
        End Set
    End Property
    Private _cerExtDesc2 As String = String.Empty
    Public Property CerExtDesc2() As String
        Get
            Return _cerExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc2.Equals(value) Then
                _cerExtDesc2 = value
                PropertyHasChanged("CerExtDesc2")
            End If
        End Set
    End Property
    Private _cerExtDesc3 As String = String.Empty
    Public Property CerExtDesc3() As String
        Get
            Return _cerExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc3.Equals(value) Then
                _cerExtDesc3 = value
                PropertyHasChanged("CerExtDesc3")
            End If
        End Set
    End Property
    Private _cerExtDesc4 As String = String.Empty
    Public Property CerExtDesc4() As String
        Get
            Return _cerExtDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc4.Equals(value) Then
                _cerExtDesc4 = value
                PropertyHasChanged("CerExtDesc4")
            End If
        End Set
    End Property
    Private _cerExtDesc5 As String = String.Empty
    Public Property CerExtDesc5() As String
        Get
            Return _cerExtDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc5.Equals(value) Then
                _cerExtDesc5 = value
                PropertyHasChanged("CerExtDesc5")
            End If
        End Set
    End Property
    Private _cerExtDesc6 As String = String.Empty
    Public Property CerExtDesc6() As String
        Get
            Return _cerExtDesc6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc6", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc6.Equals(value) Then
                _cerExtDesc6 = value
                PropertyHasChanged("CerExtDesc6")
            End If
        End Set
    End Property
    Private _cerExtDesc7 As String = String.Empty
    Public Property CerExtDesc7() As String
        Get
            Return _cerExtDesc7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc7", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc7.Equals(value) Then
                _cerExtDesc7 = value
                PropertyHasChanged("CerExtDesc7")
            End If
        End Set
    End Property
    Private _cerExtDesc8 As String = String.Empty
    Public Property CerExtDesc8() As String
        Get
            Return _cerExtDesc8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc8", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc8.Equals(value) Then
                _cerExtDesc8 = value
                PropertyHasChanged("CerExtDesc8")
            End If
        End Set
    End Property
    Private _cerExtDesc9 As String = String.Empty
    Public Property CerExtDesc9() As String
        Get
            Return _cerExtDesc9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CerExtDesc9", True)
            If value Is Nothing Then value = String.Empty
            If Not _cerExtDesc9.Equals(value) Then
                _cerExtDesc9 = value
                PropertyHasChanged("CerExtDesc9")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The EquExtDate setters have no CanWriteProperty call, so writes to them are not
    ''' authorization-checked the way the CerExtDesc setters are; nulls and unchanged values are
    ''' handled the same way.
    ''' </summary>
    Private _equExtDate1 As String = String.Empty
    Public Property EquExtDate1() As String
        Get
            Return _equExtDate1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _equExtDate1.Equals(value) Then
                _equExtDate1 = value
                PropertyHasChanged("EquExtDate1")
            End If
        End Set
    End Property
    Private _equExtDate2 As String = String.Empty
    Public Property EquExtDate2() As String
        Get
            Return _equExtDate2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _equExtDate2.Equals(value) Then
                _equExtDate2 = value
                PropertyHasChanged("EquExtDate2")
            End If
        End Set
    End Property
    Private _equExtDate3 As String = String.Empty
    Public Property EquExtDate3() As String
        Get
            Return _equExtDate3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _equExtDate3.Equals(value) Then
                _equExtDate3 = value
                PropertyHasChanged("EquExtDate3")
            End If
        End Set
    End Property
    Private _equExtDate4 As String = String.Empty
    Public Property EquExtDate4() As String
        Get
            Return _equExtDate4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _equExtDate4.Equals(value) Then
                _equExtDate4 = value
                PropertyHasChanged("EquExtDate4")
            End If
        End Set
    End Property
    Private _equExtDate5 As String = String.Empty
    Public Property EquExtDate5() As String
        Get
            Return _equExtDate5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _equExtDate5.Equals(value) Then
                _equExtDate5 = value
                PropertyHasChanged("EquExtDate5")
            End If
        End Set
    End Property

#End Region
    Protected Overrides Function GetIdValue() As Object
        ' Every instance reports the same identity "EAMLAB", so CSLA treats any two instances as
        ' the same object; this fits the single record per entity.
        Return String.Format("EAMLAB")
    End Function

    ''' <summary>
    ''' Returns 0 for any argument, so all instances sort as equal. The argument is converted to
    ''' text but not used, and a Nothing argument raises on that ToString call.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim otherId As String = IDObject.ToString()
        Return 0
    End Function

#End Region

#Region "Constructor"
    ''' <summary>
    ''' The constructor is private, so instances come only from the factory methods. The entity code
    ''' is read here once, so an object keeps the entity it was created under even if the context
    ''' changes later.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub
#End Region

#Region "Factory Methods"
    ''' <summary>
    ''' Builds an object in memory without going through the DataPortal or the database. Rules are
    ''' checked at once, so broken rules reflect the all-empty captions.
    ''' </summary>
    Public Shared Function BlankLBL() As EAMLAB
        Dim LBL As EAMLAB = New EAMLAB()
        LBL.ValidationRules.CheckRules()
        Return LBL
    End Function

    ''' <summary>
    ''' Refuses creation when ExistsCommand finds a ZEL row for the entity and raises a localized
    ''' NOACCESS message. Otherwise DataPortal.Create runs DataPortal_Create, which is marked
    ''' RunLocal.
    ''' </summary>
    Public Shared Function NewEAMLabels() As EAMLAB
        If KeyDuplicated() Then
            Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("EAMLabels")))
        End If
        Return DataPortal.Create(Of EAMLAB)(New Criteria())
    End Function

    ''' <summary>
    ''' The ID is ignored because an entity has only one caption record.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As EAMLAB
        Return NewEAMLabels()
    End Function

    Public Shared Function GetLBL() As EAMLAB
        Return DataPortal.Fetch(Of EAMLAB)(New Criteria())
    End Function

    ''' <summary>
    ''' The ID is ignored here as well; the fetch is keyed only by the entity code captured in the
    ''' constructor.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As EAMLAB
        Return GetLBL()
    End Function

    ''' <summary>
    ''' Routes a fresh Criteria through the DataPortal to DataPortal_Delete.
    ''' </summary>
    Public Shared Sub DeleteEAMLabels()
        DataPortal.Delete(New Criteria())
    End Sub

    ''' <summary>
    ''' Throws on a clean object, which the base Save would not do. It then throws on broken rules
    ''' and calls ApplyEdit to commit any pending edit level. After that, the base Save chooses
    ''' DataPortal_Insert or DataPortal_Update by IsNew.
    ''' </summary>
    Public Overrides Function Save() As EAMLAB
        If Not IsDirty Then
            Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
        End If
        If Not IsSavable Then
            Throw New Csla.Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("EAMLabels")))
        End If
        ApplyEdit()
        Return MyBase.Save()
    End Function
#End Region

#Region "Data Access"
    ' called to create a new Object
    <Serializable()> _
    Private Class Criteria
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client with no server round trip; defaults are already empty,
    ''' so only the rules need evaluating.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Holds the XML text last read by fetch after decompression, or the XML built by insert before
    ''' compression; as an instance field it travels with the serialized object.
    ''' </summary>
    Private _data As String = String.Empty

    ' used to load Object with data.
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' The record is keyed by the entity code in both VELVATIX_DB and KEY_FIELDS plus the
            ' "ZEL" table tag. Take 1 limits the load to at most one row; with no row the object
            ' keeps all captions empty.
            Dim _results = (From _HRLab In ctx.DataContext.velvatix_RFMSCs _
            Where _HRLab.VELVATIX_DB = _DTB AndAlso _HRLab.VELVATIX_TB = ZEL AndAlso _HRLab.KEY_FIELDS = _DTB Take 1)

            ' The loop body runs at most once because the query takes one row; with no matching
            ' row every caption stays empty.
            For Each _o In _results
                ' Trailing whitespace is removed from the stored text before Decompress. A
                ' decompression failure is outside the Try, so it reaches the caller.
                _data = _o.PSM_DATA.TrimEnd()
                _data = Decompress(_data)
                ' A parse failure is logged and swallowed, so the caller gets an object with empty
                ' captions instead of an exception.
                Try
                    Dim xml As XElement = XElement.Parse(_data)

                    ' xml.@ returns Nothing for a missing attribute, and Nz turns that into empty.
                    ' A record written before an attribute existed therefore still loads, and a
                    ' stored value of " Serial " loads as "Serial".
                    _cerExtDesc0 = StrUtilities.Nz(xml.@_cerExtDesc0, String.Empty).Trim()
                    _cerExtDesc1 = StrUtilities.Nz(xml.@_cerExtDesc1, String.Empty).Trim()
                    _cerExtDesc2 = StrUtilities.Nz(xml.@_cerExtDesc2, String.Empty).Trim()
                    _cerExtDesc3 = StrUtilities.Nz(xml.@_cerExtDesc3, String.Empty).Trim()
                    _cerExtDesc4 = StrUtilities.Nz(xml.@_cerExtDesc4, String.Empty).Trim()
                    _cerExtDesc5 = StrUtilities.Nz(xml.@_cerExtDesc5, String.Empty).Trim()
                    _cerExtDesc6 = StrUtilities.Nz(xml.@_cerExtDesc6, String.Empty).Trim()
                    _cerExtDesc7 = StrUtilities.Nz(xml.@_cerExtDesc7, String.Empty).Trim()
                    _cerExtDesc8 = StrUtilities.Nz(xml.@_cerExtDesc8, String.Empty).Trim()
                    _cerExtDesc9 = StrUtilities.Nz(xml.@_cerExtDesc9, String.Empty).Trim()
                    _equExtDate1 = StrUtilities.Nz(xml.@_equExtDate1, String.Empty).Trim()
                    _equExtDate2 = StrUtilities.Nz(xml.@_equExtDate2, String.Empty).Trim()
                    _equExtDate3 = StrUtilities.Nz(xml.@_equExtDate3, String.Empty).Trim()
                    _equExtDate4 = StrUtilities.Nz(xml.@_equExtDate4, String.Empty).Trim()
                    _equExtDate5 = StrUtilities.Nz(xml.@_equExtDate5, String.Empty).Trim()

                Catch xc As Exception
                    TextLogger.Log(xc)
                End Try
            Next

        End Using
    End Sub

    ' used to insert a new Object
    Protected Overrides Sub DataPortal_Insert()
        ' Serializes all fifteen captions into one XML element, compresses it and writes it with
        ' one stored-procedure call. The same method serves updates.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            Dim VELVATIX_DB As String = _DTB
            With Me

                ' Attribute names must match the names read in DataPortal_Fetch exactly; renaming
                ' one side breaks the round trip, and that caption would silently load as empty.
                Dim _xml As XElement = <dt
                                           _cerExtDesc0=<%= _cerExtDesc0.Trim() %>
                                           _cerExtDesc1=<%= _cerExtDesc1.Trim() %>
                                           _cerExtDesc2=<%= _cerExtDesc2.Trim() %>
                                           _cerExtDesc3=<%= _cerExtDesc3.Trim() %>
                                           _cerExtDesc4=<%= _cerExtDesc4.Trim() %>
                                           _cerExtDesc5=<%= _cerExtDesc5.Trim() %>
                                           _cerExtDesc6=<%= _cerExtDesc6.Trim() %>
                                           _cerExtDesc7=<%= _cerExtDesc7.Trim() %>
                                           _cerExtDesc8=<%= _cerExtDesc8.Trim() %>
                                           _cerExtDesc9=<%= _cerExtDesc9.Trim() %>
                                           _equExtDate1=<%= _equExtDate1.Trim() %>
                                           _equExtDate2=<%= _equExtDate2.Trim() %>
                                           _equExtDate3=<%= _equExtDate3.Trim() %>
                                           _equExtDate4=<%= _equExtDate4.Trim() %>
                                           _equExtDate5=<%= _equExtDate5.Trim() %>/>

                ' The element's ToString output is the text that gets compressed below.
                _data = _xml.ToString
            End With

            ' Arguments are the entity code, the ZEL tag, the entity code again, an empty string,
            ' today's date converted with ToSunDate, and the compressed XML; each save rewrites
            ' the full caption set.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, ZEL, VELVATIX_DB, String.Empty, Today.ToSunDate, Compress(_data))


        End Using


    End Sub


    ''' <summary>
    ''' Reuses the insert path, so an update writes every caption rather than only those changed.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Self-deletion forwards to the criteria-based delete with a new, empty Criteria.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria())
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
    End Sub

    ''' <summary>
    ''' Alias for KeyDuplicated, giving callers a presence check before calling NewEAMLabels.
    ''' </summary>
    Public Shared Function Exists() As Boolean
        Return KeyDuplicated()
    End Function

    ''' <summary>
    ''' Runs ExistsCommand through the DataPortal, so the query executes wherever the portal is
    ''' configured to run.
    ''' </summary>
    Public Shared Function KeyDuplicated() As Boolean
        Dim cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand())
        Return cmd.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase
        ''' <summary>
        ''' Captured on the calling side at construction and serialized with the command, so the
        ''' query uses the caller's entity code.
        ''' </summary>
        Public _DTB As String = String.Empty

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New()
            _DTB = velvatixContext.CurrentBECode
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            ' determine if a Object exits
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Filters only on VELVATIX_DB and the ZEL tag, not on KEY_FIELDS as the fetch
                ' does. Any ZEL row for the entity therefore counts, and Count > 0 sets the flag.
                Dim _results = (From _row In ctx.DataContext.velvatix_RFMSCs Where _row.VELVATIX_DB = _DTB AndAlso _row.VELVATIX_TB = ZEL)
                mExists = (_results.Count > 0)
            End Using
        End Sub
    End Class
#End Region

#Region "Plumbing"

#Region "IGenPartObject"
    ' This region is used to integrate the EAMLAB class with the rest of 
    ' the velvatixFramework, in a technical way. 

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        ' Returns this same instance and ignores newId, so the caller shares the object instead of
        ' receiving a copy.
        Return Me
    End Function

    ''' <summary>
    ''' Each call fetches a fresh copy from the database; the id is ignored downstream.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return EAMLAB.GetBO(id)
    End Function

    ''' <summary>
    ''' Private implementation of the interface's GetBO, delegating to the public getBO1.
    ''' </summary>
    Private Function GetBO_(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' "Amend" is the only command this object offers to the framework.
        Return New String() {"Amend"}
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(EAMLAB).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        ' Applies the Leaf string extension to the same full type name that myFullName returns.
        Return GetType(EAMLAB).ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        ' Returns Nothing, so the framework receives no query list for this object.
        Return Nothing
    End Function
#End Region

#End Region

End Class
End Namespace
