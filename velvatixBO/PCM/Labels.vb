' Keeps one set of label captions (ten levels, five values and five CmmValue entries) for the
' current business entity, stored as a single XML string in one reference-table row. The row is
' identified by three things: the business entity code captured at construction, the table code
' ZPL and the key thekey. DataPortal_Fetch reads the first matching row and parses its attributes
' into the private fields. DataPortal_Insert, which DataPortal_Update reuses, serializes those
' fields back into a dt element and writes them with one insert-or-update call. Save validates,
' calls LabelInfo.InvalidateCache, then persists, while ExistsCommand counts the rows matching the
' same three-part key.
#Region " Imports "

Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.spcExtensions

#End Region

Namespace PCM

#Region "Labels Class"
''' <summary>
''' Serializable so the CSLA data portal can carry the object, with its captured entity code and
''' field values, between client and server.
''' </summary>
<Serializable()> _
Public Class Labels
    Inherits BusinessBase(Of Labels)
    Implements IGenPartObject, System.IComparable
#Region " Data Definition "

    ''' <summary>
    ''' Business entity code, filled in by the constructor. It filters VELVATIX_DB on fetch and is
    ''' the first argument of the insert-or-update call, so it decides which entity's row this
    ''' object reads and writes.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Table code stored in VELVATIX_TB; ExistsCommand reads it as Labels.ZPL so both queries agree
    ''' on the row.
    ''' </summary>
    Public Const ZPL = "LAB"
    ''' <summary>
    ''' Row key in KEY_FIELDS; also returned as the object's identity and passed to ResStr when
    ''' building the invalid-object message.
    ''' </summary>
    Public Const thekey = "PCMLabel"

    ''' <summary>
    ''' All caption fields start as empty strings, not Nothing, so the Equals calls in the setters
    ''' never run on a null field.
    ''' </summary>
    Private _l0 As String = String.Empty
    Private _l1 As String = String.Empty
    Private _l2 As String = String.Empty
    Private _l3 As String = String.Empty
    Private _l4 As String = String.Empty
    Private _l5 As String = String.Empty
    Private _l6 As String = String.Empty
    Private _l7 As String = String.Empty
    Private _l8 As String = String.Empty
    Private _l9 As String = String.Empty

    ''' <summary>
    ''' Each setter follows this pattern: it checks write permission, turns Nothing into an empty
    ''' string, and raises PropertyHasChanged only on a real change. The comparison is ordinal and
    ''' case-sensitive, so "abc" to "ABC" counts as a change, but Nothing over an empty field does
    ''' not.
    ''' </summary>
    Public Property Level0() As String
        Get
            Return _l0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level0", True)
            If value Is Nothing Then value = String.Empty
            If Not _l0.Equals(value) Then
                _l0 = value
                PropertyHasChanged("Level0")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The string passed to CanWriteProperty and PropertyHasChanged must match the property name
    ''' exactly, or authorization and change notification apply to the wrong name.
    ''' </summary>
    Public Property Level1() As String
        Get
            Return _l1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level1", True)
            If value Is Nothing Then value = String.Empty
            If Not _l1.Equals(value) Then
                _l1 = value
                PropertyHasChanged("Level1")
            End If
        End Set
    End Property

    Public Property Level2() As String
        Get
            Return _l2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level2", True)
            If value Is Nothing Then value = String.Empty
            If Not _l2.Equals(value) Then
                _l2 = value
                PropertyHasChanged("Level2")
            End If
        End Set
    End Property

    Public Property Level3() As String
        Get
            Return _l3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level3", True)
            If value Is Nothing Then value = String.Empty
            If Not _l3.Equals(value) Then
                _l3 = value
                PropertyHasChanged("Level3")
            End If
        End Set
    End Property

    Public Property Level4() As String
        Get
            Return _l4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level4", True)
            If value Is Nothing Then value = String.Empty
            If Not _l4.Equals(value) Then
                _l4 = value
                PropertyHasChanged("Level4")
            End If
        End Set
    End Property

    Public Property Level5() As String
        Get
            Return _l5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level5", True)
            If value Is Nothing Then value = String.Empty
            If Not _l5.Equals(value) Then
                _l5 = value
                PropertyHasChanged("Level5")
            End If
        End Set
    End Property

    Public Property Level6() As String
        Get
            Return _l6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level6", True)
            If value Is Nothing Then value = String.Empty
            If Not _l6.Equals(value) Then
                _l6 = value
                PropertyHasChanged("Level6")
            End If
        End Set
    End Property

    Public Property Level7() As String
        Get
            Return _l7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level7", True)
            If value Is Nothing Then value = String.Empty
            If Not _l7.Equals(value) Then
                _l7 = value
                PropertyHasChanged("Level7")
            End If
        End Set
    End Property

    Public Property Level8() As String
        Get
            Return _l8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level8", True)
            If value Is Nothing Then value = String.Empty
            If Not _l8.Equals(value) Then
                _l8 = value
                PropertyHasChanged("Level8")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Level9 is the last caption written by DataPortal_Insert and read back in DataPortal_Fetch;
    ''' adding a Level10 needs a field, a property, and an attribute on both sides.
    ''' </summary>
    Public Property Level9() As String
        Get
            Return _l9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Level9", True)
            If value Is Nothing Then value = String.Empty
            If Not _l9.Equals(value) Then
                _l9 = value
                PropertyHasChanged("Level9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Value fields are kept in the same XML string as the level captions and follow the same
    ''' empty-not-Nothing rule.
    ''' </summary>
    Private _v1 As String = String.Empty
    Private _v2 As String = String.Empty
    Private _v3 As String = String.Empty
    Private _v4 As String = String.Empty
    Private _v5 As String = String.Empty

    ''' <summary>
    ''' Same setter pattern as the level captions: Nothing becomes empty, and only a real change
    ''' raises PropertyHasChanged.
    ''' </summary>
    Public Property Value1() As String
        Get
            Return _v1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value1", True)
            If value Is Nothing Then value = String.Empty
            If Not _v1.Equals(value) Then
                _v1 = value
                PropertyHasChanged("Value1")
            End If
        End Set
    End Property

    Public Property Value2() As String
        Get
            Return _v2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value2", True)
            If value Is Nothing Then value = String.Empty
            If Not _v2.Equals(value) Then
                _v2 = value
                PropertyHasChanged("Value2")
            End If
        End Set
    End Property

    Public Property Value3() As String
        Get
            Return _v3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value3", True)
            If value Is Nothing Then value = String.Empty
            If Not _v3.Equals(value) Then
                _v3 = value
                PropertyHasChanged("Value3")
            End If
        End Set
    End Property

    Public Property Value4() As String
        Get
            Return _v4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value4", True)
            If value Is Nothing Then value = String.Empty
            If Not _v4.Equals(value) Then
                _v4 = value
                PropertyHasChanged("Value4")
            End If
        End Set
    End Property

    Public Property Value5() As String
        Get
            Return _v5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Value5", True)
            If value Is Nothing Then value = String.Empty
            If Not _v5.Equals(value) Then
                _v5 = value
                PropertyHasChanged("Value5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CmmValue fields are the third group stored in the XML string, written as _cmmV1 to _cmmV5
    ''' attributes.
    ''' </summary>
    Private _cmmV1 As String = String.Empty
    Private _cmmV2 As String = String.Empty
    Private _cmmV3 As String = String.Empty
    Private _cmmV4 As String = String.Empty
    Private _cmmV5 As String = String.Empty

    ''' <summary>
    ''' Same setter pattern as the other groups; the property name string drives authorization and
    ''' notification.
    ''' </summary>
    Public Property CmmValue1() As String
        Get
            Return _cmmV1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CmmValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _cmmV1.Equals(value) Then
                _cmmV1 = value
                PropertyHasChanged("CmmValue1")
            End If
        End Set
    End Property

    Public Property CmmValue2() As String
        Get
            Return _cmmV2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CmmValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _cmmV2.Equals(value) Then
                _cmmV2 = value
                PropertyHasChanged("CmmValue2")
            End If
        End Set
    End Property

    Public Property CmmValue3() As String
        Get
            Return _cmmV3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CmmValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _cmmV3.Equals(value) Then
                _cmmV3 = value
                PropertyHasChanged("CmmValue3")
            End If
        End Set
    End Property

    Public Property CmmValue4() As String
        Get
            Return _cmmV4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CmmValue4", True)
            If value Is Nothing Then value = String.Empty
            If Not _cmmV4.Equals(value) Then
                _cmmV4 = value
                PropertyHasChanged("CmmValue4")
            End If
        End Set
    End Property

    Public Property CmmValue5() As String
        Get
            Return _cmmV5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CmmValue5", True)
            If value Is Nothing Then value = String.Empty
            If Not _cmmV5.Equals(value) Then
                _cmmV5 = value
                PropertyHasChanged("CmmValue5")
            End If
        End Set
    End Property

#End Region

#Region " Overloads "

    ''' <summary>
    ''' Every instance returns the same identity, the text of thekey. String.Format with no
    ''' arguments returns it unchanged, because thekey holds no placeholders.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format(thekey)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer _
        Implements System.IComparable.CompareTo
        Dim sLabel As String = IDObject.ToString
        Return 0
    End Function

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Holds the raw XML text: the trimmed PSM_DATA after a fetch, or the newly built element
    ''' string during an insert.
    ''' </summary>
    Private _data As Object = String.Empty
    ''' <summary>
    ''' Private, so instances come only from the factory methods. The entity code is read once here,
    ''' so a later change of context does not redirect this object's reads or writes.
    ''' </summary>
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Creates an instance directly, skipping the data portal. No DataPortal_Create rule check runs
    ''' and nothing is read from the database.
    ''' </summary>
    Public Shared Function BlankLabels() As Labels
        Return New Labels()
    End Function

#End Region

#Region " CSLA Macros "
    ''' <summary>
    ''' Goes through the data portal; DataPortal_Create is marked RunLocal, so it runs on the client
    ''' and only checks rules.
    ''' </summary>
    Public Shared Function NewPCMLabels() As Labels
        Return DataPortal.Create(Of Labels)(New Criteria())
    End Function

    ''' <summary>
    ''' The ID is not consulted. There is one row per entity code, so this yields the same result as
    ''' NewPCMLabels.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As Labels
        Return NewPCMLabels()
    End Function

    ''' <summary>
    ''' If no row matches, the fetch loop never runs and the object comes back with every field
    ''' empty.
    ''' </summary>
    Public Shared Function GetLabels() As Labels
        Return DataPortal.Fetch(Of Labels)(New Criteria())
    End Function

    Public Shared Function GetBO(ByVal ID As String) As Labels
        Return GetLabels()
    End Function

    Public Shared Sub DeletePCMLabels()
        DataPortal.Delete(New Criteria())
    End Sub

    ''' <summary>
    ''' Both checks run before anything changes, so a clean or invalid object throws without
    ''' touching the cache. The cache is cleared before persisting, and ApplyEdit commits any open
    ''' edit level first. The data portal returns a new instance, so callers must keep the returned
    ''' object.
    ''' </summary>
    Public Overrides Function Save() As Labels
        If Not Me.IsDirty Then
            Throw New Validation.ValidationException(velvatix.Helper.ResStr("NOTDIRTY"))
        End If
        If Not Me.IsSavable Then
            Throw New Validation.ValidationException(String.Format(velvatix.Helper.ResStr("INVALID"), ResStr(thekey)))
        End If
        LabelInfo.InvalidateCache()

        Me.ApplyEdit()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client, since creation needs no database access.
    ''' </summary>
    <CSLA.RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Take 1 reads at most one row, even if several rows share the key. Fields are assigned
    ''' directly rather than through the properties, so loading raises no change notifications or
    ''' permission checks. If the XML fails to parse, the error is logged and not rethrown, and the
    ''' caller gets an object with empty fields.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using lcr As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()

            Dim res = From _POLabels In lcr.DataContext.velvatix_RFMSCs _
                      Where _POLabels.VELVATIX_DB = _DTB AndAlso _
                      _POLabels.VELVATIX_TB = ZPL AndAlso _
                      _POLabels.KEY_FIELDS = thekey _
                      Take 1

            For Each row As velvatix_RFMSC In res
                ' PSM_DATA is trimmed of trailing whitespace before parsing, and the trimmed text
                ' is kept in _data.
                _data = row.PSM_DATA.TrimEnd()
                Try
                    Dim xSettings As XElement = XElement.Parse(_data)
                    ' These attribute names must match those written in DataPortal_Insert. A
                    ' missing attribute, such as one absent from an older row, gives Nothing from
                    ' the @ axis, which is then passed with String.Empty as the fallback.
                    _l0 = DNz(xSettings.@_level0, String.Empty).Trim
                    _l1 = DNz(xSettings.@_level1, String.Empty).Trim
                    _l2 = DNz(xSettings.@_level2, String.Empty).Trim
                    _l3 = DNz(xSettings.@_level3, String.Empty).Trim
                    _l4 = DNz(xSettings.@_level4, String.Empty).Trim
                    _l5 = DNz(xSettings.@_level5, String.Empty).Trim
                    _l6 = DNz(xSettings.@_level6, String.Empty).Trim
                    _l7 = DNz(xSettings.@_level7, String.Empty).Trim
                    _l8 = DNz(xSettings.@_level8, String.Empty).Trim
                    _l9 = DNz(xSettings.@_level9, String.Empty).Trim

                    ' The value and CmmValue attributes go through Nz, while the level captions
                    ' above go through DNz.
                    _v1 = Nz(xSettings.@_v1, String.Empty).Trim
                    _v2 = Nz(xSettings.@_v2, String.Empty).Trim
                    _v3 = Nz(xSettings.@_v3, String.Empty).Trim
                    _v4 = Nz(xSettings.@_v4, String.Empty).Trim
                    _v5 = Nz(xSettings.@_v5, String.Empty).Trim

                    _cmmV1 = Nz(xSettings.@_cmmV1, String.Empty).Trim
                    _cmmV2 = Nz(xSettings.@_cmmV2, String.Empty).Trim
                    _cmmV3 = Nz(xSettings.@_cmmV3, String.Empty).Trim
                    _cmmV4 = Nz(xSettings.@_cmmV4, String.Empty).Trim
                    _cmmV5 = Nz(xSettings.@_cmmV5, String.Empty).Trim


                Catch Ex As Exception
                    TextLogger.Log(Ex)
                End Try
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using lcr As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()

            ' These attribute names must match the ones read in DataPortal_Fetch. Renaming one
            ' side makes the old value read back as empty. LINQ to XML escapes attribute text, so
            ' a caption like A & B is stored as _level0="A &amp; B" and reads back unchanged.
            _data = <dt _level0=<%= _l0.Trim %>
                        _level1=<%= _l1.Trim %>
                        _level2=<%= _l2.Trim %>
                        _level3=<%= _l3.Trim %>
                        _level4=<%= _l4.Trim %>
                        _level5=<%= _l5.Trim %>
                        _level6=<%= _l6.Trim %>
                        _level7=<%= _l7.Trim %>
                        _level8=<%= _l8.Trim %>
                        _level9=<%= _l9.Trim %>
                        _v1=<%= _v1.Trim %>
                        _v2=<%= _v2.Trim %>
                        _v3=<%= _v3.Trim %>
                        _v4=<%= _v4.Trim %>
                        _v5=<%= _v5.Trim %>
                        _cmmV1=<%= _cmmV1.Trim %>
                        _cmmV2=<%= _cmmV2.Trim %>
                        _cmmV3=<%= _cmmV3.Trim %>
                        _cmmV4=<%= _cmmV4.Trim %>
                        _cmmV5=<%= _cmmV5.Trim %>/>.ToString

            ' One procedure call both creates and replaces the row for this key, which is why
            ' DataPortal_Update simply calls this method. Values are trimmed on write as well as
            ' on read, so leading and trailing spaces never survive a round trip.
            lcr.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, ZPL, thekey, String.Empty, Today.ToSunDate, _data)

        End Using
    End Sub

    ''' <summary>
    ''' Update and insert share one code path, since the stored procedure handles both a missing and
    ''' an existing row.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria())
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
    End Sub

    ''' <summary>
    ''' Shared: it checks the entity code in the current context, not the code held by any
    ''' particular instance.
    ''' </summary>
    Public Shared Function Exists() As Boolean
        'exists tests whether the object has a duplicated key combination in the DB
        Return KeyDuplicated()
    End Function

    ''' <summary>
    ''' Runs ExistsCommand through the data portal. The result is true as soon as one matching row
    ''' exists, so a single stored row returns true, not only a duplicate.
    ''' </summary>
    Public Shared Function KeyDuplicated() As Boolean
        Dim cmd As ExistsCommand = DataPortal.Execute(New ExistsCommand())
        Return cmd.Exists
    End Function

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return Me
    End Function

    ''' <summary>
    ''' Part of the lookup chain: IGenPartObject.GetBO, then getBO1, then GetBO, then GetLabels. The
    ''' id passes through but never affects which row is fetched.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Offers one command, "Amend", to callers working through IGenPartObject.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return New String() {"Amend"}
    End Function

    ''' <summary>
    ''' Returns the namespace-qualified type name; myName passes the same text to Leaf.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(Labels).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(Labels).ToString.Leaf
    End Function

    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Carries no data, because the row key comes from constants and the context. Its type lets the
    ''' data portal pick the matching DataPortal_ overloads.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

    End Class

#Region "Exists Command"

    ''' <summary>
    ''' Counts the stored rows for the current entity code, table code and key on the data portal
    ''' server.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        ''' <summary>
        ''' Set in the constructor on the calling side; as a serialized field it travels with the
        ''' command, so the server queries the caller's entity code.
        ''' </summary>
        Public _DTB As String = String.Empty

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New()
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End Sub

        ''' <summary>
        ''' Unlike the fetch, this query has no Take. Count covers every matching row, and any count
        ''' above zero sets mExists.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            Using lcr As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext()

                Dim res = From _row In lcr.DataContext.velvatix_RFMSCs _
                                  Where _row.VELVATIX_DB = _DTB _
                                   AndAlso _row.VELVATIX_TB = Labels.ZPL _
                                   AndAlso _row.KEY_FIELDS = Labels.thekey

                mExists = (res.Count > 0)
            End Using
        End Sub

    End Class

#End Region

End Class
#End Region
End Namespace
