' Holds one settings record per business entity, made of movement descriptions, movement dates,
' document fields, fifteen value fields and a one-letter after-import action, and stores it as XML
' attributes in a single velvatix_RFMSCs row. Reads and writes locate that row by the current
' business entity code and the constant table tag ZIE. GetICEX serves a shared cached instance and
' refetches only when the current entity code changes. Save clears the cache before writing, so
' the next read reloads the stored row. NewICEX refuses to create a record when ExistsCommand
' already finds one for the entity.
#Region "Imports"

Imports System.Data.Linq
Imports System.Linq.Expressions
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla

#End Region

Namespace PI

    ''' <summary>
    ''' CSLA editable root, marked Serializable so the data portal can move it between client and
    ''' server; IGenPartObject lets generic code fetch it, name it and list its commands.
    ''' </summary>
    <Serializable()> _
     Public Class ICEX

        Inherits Csla.BusinessBase(Of ICEX)
        Implements IGenPartObject, IComparable

#Region "Class Level Variables"

        ''' <summary>
        ''' Table tag for every row this class reads, writes or counts in velvatix_RFMSCs;
        ''' GetIdValue also returns it, so every instance reports the same identity.
        ''' </summary>
        Public Const ZIE = "ZIE"
        ''' <summary>
        ''' One value per type, read by DataPortal_Fetch, so at any moment it holds the entity seen
        ''' by whichever instance was constructed most recently.
        ''' </summary>
        Shared _DTB As String = String.Empty
        ''' <summary>
        ''' The business entity code captured when this instance was constructed.
        ''' </summary>
        Private _myDTB As String = String.Empty

#End Region

#Region "Business Properties and Methods"

#Region "Properties"

        Private _icexMovDesc1 As String = String.Empty
        ''' <summary>
        ''' Each string property below follows the same pattern: check write permission, turn
        ''' Nothing into an empty string, and assign and notify only when the value really differs,
        ''' so reassigning identical text leaves IsDirty untouched.
        ''' </summary>
        Public Property IcexMovDesc1() As String
            Get
                Return _icexMovDesc1
            End Get
            Set(ByVal value As String)
                ' CSLA checks write authorization for the calling property; passing True makes it
                ' throw instead of returning False when the user may not write.
                CanWriteProperty(True)
                ' Normalising Nothing keeps the backing field non-null, which the Equals call
                ' below and the Trim calls in DataPortal_Insert rely on.
                If value Is Nothing Then value = String.Empty
                ' String.Equals is ordinal and case-sensitive, so changing only the letter case
                ' still counts as a change and marks the object dirty.
                If Not _icexMovDesc1.Equals(value) Then
                    _icexMovDesc1 = value
                    ' Marks the object dirty, reruns rules for this property and raises
                    ' PropertyChanged so bound controls refresh.
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexMovDesc2 As String = String.Empty
        Public Property IcexMovDesc2() As String
            Get
                Return _icexMovDesc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDesc2.Equals(value) Then
                    _icexMovDesc2 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexMovDesc3 As String = String.Empty
        Public Property IcexMovDesc3() As String
            Get
                Return _icexMovDesc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDesc3.Equals(value) Then
                    _icexMovDesc3 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexMovDesc4 As String = String.Empty
        Public Property IcexMovDesc4() As String
            Get
                Return _icexMovDesc4
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDesc4.Equals(value) Then
                    _icexMovDesc4 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexMovDesc5 As String = String.Empty
        Public Property IcexMovDesc5() As String
            Get
                Return _icexMovDesc5
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDesc5.Equals(value) Then
                    _icexMovDesc5 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property

        ''' <summary>
        ''' Dates are kept as plain strings; nothing in this class parses or checks their format,
        ''' and they round-trip through the XML row exactly as entered, apart from trimming.
        ''' </summary>
        Private _icexMovDate1 As String = String.Empty
        Public Property IcexMovDate1() As String
            Get
                Return _icexMovDate1
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDate1.Equals(value) Then
                    _icexMovDate1 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexMovDate2 As String = String.Empty
        Public Property IcexMovDate2() As String
            Get
                Return _icexMovDate2
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDate2.Equals(value) Then
                    _icexMovDate2 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexMovDate3 As String = String.Empty
        Public Property IcexMovDate3() As String
            Get
                Return _icexMovDate3
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDate3.Equals(value) Then
                    _icexMovDate3 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexMovDate4 As String = String.Empty
        Public Property IcexMovDate4() As String
            Get
                Return _icexMovDate4
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDate4.Equals(value) Then
                    _icexMovDate4 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexMovDate5 As String = String.Empty
        Public Property IcexMovDate5() As String
            Get
                Return _icexMovDate5
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexMovDate5.Equals(value) Then
                    _icexMovDate5 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property


        Private _icexDoc1 As String = String.Empty
        Public Property IcexDoc1() As String
            Get
                Return _icexDoc1
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexDoc1.Equals(value) Then
                    _icexDoc1 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexDoc2 As String = String.Empty
        Public Property IcexDoc2() As String
            Get
                Return _icexDoc2
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexDoc2.Equals(value) Then
                    _icexDoc2 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexDoc3 As String = String.Empty
        Public Property IcexDoc3() As String
            Get
                Return _icexDoc3
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexDoc3.Equals(value) Then
                    _icexDoc3 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexDoc4 As String = String.Empty
        Public Property IcexDoc4() As String
            Get
                Return _icexDoc4
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexDoc4.Equals(value) Then
                    _icexDoc4 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property


        Private _icexValue01 As String = String.Empty
        Public Property IcexValue01() As String
            Get
                Return _icexValue01
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue01.Equals(value) Then
                    _icexValue01 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue02 As String = String.Empty
        Public Property IcexValue02() As String
            Get
                Return _icexValue02
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue02.Equals(value) Then
                    _icexValue02 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue03 As String = String.Empty
        Public Property IcexValue03() As String
            Get
                Return _icexValue03
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue03.Equals(value) Then
                    _icexValue03 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue04 As String = String.Empty
        Public Property IcexValue04() As String
            Get
                Return _icexValue04
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue04.Equals(value) Then
                    _icexValue04 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue05 As String = String.Empty
        Public Property IcexValue05() As String
            Get
                Return _icexValue05
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue05.Equals(value) Then
                    _icexValue05 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue06 As String = String.Empty
        Public Property IcexValue06() As String
            Get
                Return _icexValue06
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue06.Equals(value) Then
                    _icexValue06 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue07 As String = String.Empty
        Public Property IcexValue07() As String
            Get
                Return _icexValue07
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue07.Equals(value) Then
                    _icexValue07 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue08 As String = String.Empty
        Public Property IcexValue08() As String
            Get
                Return _icexValue08
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue08.Equals(value) Then
                    _icexValue08 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue09 As String = String.Empty
        Public Property IcexValue09() As String
            Get
                Return _icexValue09
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue09.Equals(value) Then
                    _icexValue09 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue10 As String = String.Empty
        Public Property IcexValue10() As String
            Get
                Return _icexValue10
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue10.Equals(value) Then
                    _icexValue10 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue11 As String = String.Empty
        Public Property IcexValue11() As String
            Get
                Return _icexValue11
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue11.Equals(value) Then
                    _icexValue11 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue12 As String = String.Empty
        Public Property IcexValue12() As String
            Get
                Return _icexValue12
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue12.Equals(value) Then
                    _icexValue12 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue13 As String = String.Empty
        Public Property IcexValue13() As String
            Get
                Return _icexValue13
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue13.Equals(value) Then
                    _icexValue13 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue14 As String = String.Empty
        Public Property IcexValue14() As String
            Get
                Return _icexValue14
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue14.Equals(value) Then
                    _icexValue14 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property
        Private _icexValue15 As String = String.Empty
        Public Property IcexValue15() As String
            Get
                Return _icexValue15
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _icexValue15.Equals(value) Then
                    _icexValue15 = value
                    PropertyHasChanged()
                End If

            End Set
        End Property


        ''' <summary>
        ''' One letter shared by the three flags below: "A" for AttachedToJournal, "R" for
        ''' RenameFile, "D" for DeleteFile, or empty when no choice has been stored; it is saved as
        ''' the _afterImportAction attribute.
        ''' </summary>
        Private _afterImportAction As String = String.Empty
        Public Property AttachedToJournal() As Boolean
            Get
                Return _afterImportAction.MatchesRegExp("A", True)
            End Get
            Set(ByVal value As Boolean)
                ' Assigning False is ignored; a flag is cleared only by setting another one to
                ' True, which makes the three behave like a radio group.
                If value Then
                    _afterImportAction = "A"
                    ' All three notifications are raised because the three properties read the
                    ' same field, so changing one changes what the other two return.
                    PropertyHasChanged("AttachedToJournal")
                    PropertyHasChanged("RenameFile")
                    PropertyHasChanged("DeleteFile")
                End If
            End Set
        End Property

        Public Property RenameFile() As Boolean
            Get
                ' An empty action also reads as rename, so a record saved without a choice shows
                ' RenameFile as the selected option.
                Return _afterImportAction.MatchesRegExp("R", True) Or String.IsNullOrEmpty(_afterImportAction)
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    _afterImportAction = "R"
                    PropertyHasChanged("AttachedToJournal")
                    PropertyHasChanged("RenameFile")
                    PropertyHasChanged("DeleteFile")
                End If
            End Set
        End Property

        Public Property DeleteFile() As Boolean
            Get
                Return _afterImportAction.MatchesRegExp("D", True)
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    _afterImportAction = "D"
                    PropertyHasChanged("AttachedToJournal")
                    PropertyHasChanged("RenameFile")
                    PropertyHasChanged("DeleteFile")
                End If
            End Set
        End Property

#End Region

#Region "Required Routines"


        ''' <summary>
        ''' CSLA uses this value as the object's identity; because it is a constant, every ICEX
        ''' instance reports the same identity.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object

            Return ZIE

        End Function

        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo

            Dim ID As String = IDObject.ToString

            Return 0

        End Function

#End Region

#Region "Business Rules"

        Private Sub AddSharedCommonRules()
        End Sub

        Protected Overrides Sub AddBusinessRules()

            AddSharedCommonRules()
            MyBase.AddBusinessRules()

        End Sub

#End Region

#Region "Authorization Rules"
#End Region

#Region "Factory Methods"

        Private Sub New()
            ' The shared _DTB is the key for the fetch query. It is overwritten with the current
            ' business entity every time any instance is constructed, so each instance keeps its
            ' own copy for the insert and the cache check.
            _DTB = velvatixContext.CurrentBECode()
            _myDTB = _DTB

        End Sub

        ''' <summary>
        ''' Builds an instance without the data portal, so no rules run and no existence check is
        ''' made, but the constructor still captures the current entity code.
        ''' </summary>
        Public Shared Function BlankICEX() As ICEX
            Return New ICEX
        End Function

        ''' <summary>
        ''' Creation is allowed only while no row exists for the current entity; otherwise it throws
        ''' SecurityException with the NOACCESS message, and the existing record is reached through
        ''' GetICEX.
        ''' </summary>
        Public Shared Function NewICEX() As ICEX

            If KeyDuplicated() Then
                Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr("ICEX")))
            End If
            ' The data portal constructs the object, which captures the entity code, and then runs
            ' DataPortal_Create locally.
            Return DataPortal.Create(Of ICEX)(New Criteria)

        End Function

        ''' <summary>
        ''' The ID argument is ignored, because there is one record per entity and the entity code
        ''' alone selects it.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As ICEX
            Return NewICEX()
        End Function

        ''' <summary>
        ''' Process-wide cache of the last fetched record. It is replaced rather than updated, so a
        ''' caller holding an older reference keeps the old values after a refetch.
        ''' </summary>
        Shared _icexInfo As ICEX = Nothing

        Public Shared Function GetICEX() As ICEX
            ' The cache belongs to one business entity. It is refetched when the current entity
            ' code differs from the code the cached instance captured at construction. For
            ' example, switching from entity X to Y forces one fetch, and later calls for Y hit
            ' the cache.
            If _icexInfo Is Nothing OrElse velvatixContext.CurrentBECode() <> _icexInfo._myDTB Then
                ' The data portal constructs a fresh instance first, which sets the shared _DTB to
                ' the current entity, and only then runs DataPortal_Fetch, which filters on that
                ' value.
                _icexInfo = DataPortal.Fetch(Of ICEX)(New Criteria)
            End If
            Return _icexInfo
        End Function

        ''' <summary>
        ''' Clearing the reference forces the next GetICEX to read the row from the database; Save
        ''' calls this before writing.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _icexInfo = Nothing
        End Sub

        ''' <summary>
        ''' The ID is ignored; the result is the cached record for the current entity.
        ''' </summary>
        Public Shared Function GetBO(ByVal ID As String) As ICEX
            Return GetICEX()
        End Function

        Public Shared Sub DeleteICEX()

        End Sub

        ''' <summary>
        ''' Rejects unchanged objects and objects that cannot be saved with ValidationException,
        ''' then routes through MyBase.Save to DataPortal_Insert or DataPortal_Update, which perform
        ''' the same upsert. The saved object that is returned is not put into the cache.
        ''' </summary>
        Public Overloads Overrides Function Save() As ICEX

            If Not Me.IsDirty Then Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
            If Not Me.IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("ICEX")))

            ' Commits any BeginEdit snapshot so the current values are the ones written and CSLA
            ' does not refuse the save because the object is still in an edit level.
            ApplyEdit()
            ' The cache is cleared before the write, so even if the save throws, the next GetICEX
            ' goes back to the database.
            InvalidateCache()

            Return MyBase.Save()

        End Function

        Public Function CloneICEX(ByVal ID As String) As ICEX

            Return Me

        End Function

#Region "Data Access"

#Region "Shared Ctr"
#End Region

        ''' <summary>
        ''' RunLocal makes the data portal run this on the caller's side, since a blank record needs
        ''' no database access; CheckRules sets IsValid correctly from the start.
        ''' </summary>
        <Csla.RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)

            ValidationRules.CheckRules()

        End Sub

        ''' <summary>
        ''' Carries no values, because the fetch takes the entity code from the shared _DTB rather
        ''' than from the criteria.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
        End Class

        ''' <summary>
        ''' Reads at most one matching row. If none exists, every field keeps its empty default, so
        ''' a missing record and an empty record look the same to callers.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

            Using CM = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim iQuery = From _icex In CM.DataContext.velvatix_RFMSCs _
                                                Where _icex.VELVATIX_DB = _DTB _
                                                AndAlso _icex.VELVATIX_TB = ZIE _
                                                AndAlso _icex.KEY_FIELDS = _DTB Take 1
                Dim rowData As velvatix_RFMSC


                For Each rowData In iQuery
                    ' Trailing padding from the PSM_DATA column is removed before the text is
                    ' parsed.
                    _data = rowData.PSM_DATA.TrimEnd
                    ' A parse or read failure is logged and swallowed: fields assigned before the
                    ' failure keep their loaded values and the rest stay empty, so the caller gets
                    ' a partly loaded object instead of an exception.
                    Try
                        Dim dataXML As XElement = XElement.Parse(_data)
                        ' The attribute axis returns Nothing for an absent attribute and the
                        ' fallback turns it into an empty string, so a row lacking some attributes
                        ' still loads.
                        Me._icexMovDesc1 = DNz(dataXML.@_icexMovDesc1, String.Empty).Trim
                        Me._icexMovDesc2 = DNz(dataXML.@_icexMovDesc2, String.Empty).Trim
                        Me._icexMovDesc3 = DNz(dataXML.@_icexMovDesc3, String.Empty).Trim
                        Me._icexMovDesc4 = DNz(dataXML.@_icexMovDesc4, String.Empty).Trim
                        Me._icexMovDesc5 = DNz(dataXML.@_icexMovDesc5, String.Empty).Trim

                        Me._icexMovDate1 = DNz(dataXML.@_icexMovDate1, String.Empty).Trim
                        Me._icexMovDate2 = DNz(dataXML.@_icexMovDate2, String.Empty).Trim
                        Me._icexMovDate3 = DNz(dataXML.@_icexMovDate3, String.Empty).Trim
                        Me._icexMovDate4 = DNz(dataXML.@_icexMovDate4, String.Empty).Trim
                        Me._icexMovDate5 = DNz(dataXML.@_icexMovDate5, String.Empty).Trim

                        Me._icexDoc1 = DNz(dataXML.@_icexDoc1, String.Empty).Trim
                        Me._icexDoc2 = DNz(dataXML.@_icexDoc2, String.Empty).Trim
                        Me._icexDoc3 = DNz(dataXML.@_icexDoc3, String.Empty).Trim
                        Me._icexDoc4 = DNz(dataXML.@_icexDoc4, String.Empty).Trim

                        Me._icexValue01 = Nz(dataXML.@_icexValue01, String.Empty).Trim
                        Me._icexValue02 = Nz(dataXML.@_icexValue02, String.Empty).Trim
                        Me._icexValue03 = Nz(dataXML.@_icexValue03, String.Empty).Trim
                        Me._icexValue04 = Nz(dataXML.@_icexValue04, String.Empty).Trim
                        Me._icexValue05 = Nz(dataXML.@_icexValue05, String.Empty).Trim
                        Me._icexValue06 = Nz(dataXML.@_icexValue06, String.Empty).Trim
                        Me._icexValue07 = Nz(dataXML.@_icexValue07, String.Empty).Trim
                        Me._icexValue08 = Nz(dataXML.@_icexValue08, String.Empty).Trim
                        Me._icexValue09 = Nz(dataXML.@_icexValue09, String.Empty).Trim
                        Me._icexValue10 = Nz(dataXML.@_icexValue10, String.Empty).Trim
                        Me._icexValue11 = Nz(dataXML.@_icexValue11, String.Empty).Trim
                        Me._icexValue12 = Nz(dataXML.@_icexValue12, String.Empty).Trim
                        Me._icexValue13 = Nz(dataXML.@_icexValue13, String.Empty).Trim
                        Me._icexValue14 = Nz(dataXML.@_icexValue14, String.Empty).Trim
                        Me._icexValue15 = Nz(dataXML.@_icexValue15, String.Empty).Trim

                        Me._afterImportAction = DNz(dataXML.@_afterImportAction, String.Empty).Trim

                    Catch ex As Exception
                        TextLogger.Log(ex)
                    End Try
                Next

            End Using
        End Sub

        ''' <summary>
        ''' Raw XML text: filled from PSM_DATA during fetch and rebuilt from the fields in
        ''' DataPortal_Insert.
        ''' </summary>
        Dim _data As Object = String.Empty

        ''' <summary>
        ''' Builds one dt element with an attribute per field, each trimmed, and passes it to
        ''' velvatix_RFMSC_InsertUpdate. The attribute names must stay identical to those read in
        ''' DataPortal_Fetch, or values written here will load back empty.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()

            Using CM = ContextManager(Of REF_DATADataContext).GetDataContext

                ' The key column gets the instance's own entity code, matching the fetch filter in
                ' which KEY_FIELDS equals the entity code.
                Dim KF As String = _myDTB

                ' Embedded expressions in the XML literal escape quotes, ampersands and angle
                ' brackets in the text, so user input survives the XElement.Parse in the fetch.
                _data = _
                    <dt
                         _icexMovDesc1=<%= _icexMovDesc1.Trim %>
                         _icexMovDesc2=<%= _icexMovDesc2.Trim %>
                         _icexMovDesc3=<%= _icexMovDesc3.Trim %>
                         _icexMovDesc4=<%= _icexMovDesc4.Trim %>
                         _icexMovDesc5=<%= _icexMovDesc5.Trim %>
                         _icexMovDate1=<%= _icexMovDate1.Trim %>
                         _icexMovDate2=<%= _icexMovDate2.Trim %>
                         _icexMovDate3=<%= _icexMovDate3.Trim %>
                         _icexMovDate4=<%= _icexMovDate4.Trim %>
                         _icexMovDate5=<%= _icexMovDate5.Trim %>
                         _icexDoc1=<%= _icexDoc1.Trim %>
                         _icexDoc2=<%= _icexDoc2.Trim %>
                         _icexDoc3=<%= _icexDoc3.Trim %>
                         _icexDoc4=<%= _icexDoc4.Trim %>
                         _icexValue01=<%= _icexValue01.Trim %>
                         _icexValue02=<%= _icexValue02.Trim %>
                         _icexValue03=<%= _icexValue03.Trim %>
                         _icexValue04=<%= _icexValue04.Trim %>
                         _icexValue05=<%= _icexValue05.Trim %>
                         _icexValue06=<%= _icexValue06.Trim %>
                         _icexValue07=<%= _icexValue07.Trim %>
                         _icexValue08=<%= _icexValue08.Trim %>
                         _icexValue09=<%= _icexValue09.Trim %>
                         _icexValue10=<%= _icexValue10.Trim %>
                         _icexValue11=<%= _icexValue11.Trim %>
                         _icexValue12=<%= _icexValue12.Trim %>
                         _icexValue13=<%= _icexValue13.Trim %>
                         _icexValue14=<%= _icexValue14.Trim %>
                         _icexValue15=<%= _icexValue15.Trim %>
                         _afterImportAction=<%= _afterImportAction.Trim %>/>.ToString

                ' Uses _myDTB rather than the shared _DTB, so an instance constructed for another
                ' entity in the meantime cannot redirect this write to the wrong row.
                CM.DataContext.velvatix_RFMSC_InsertUpdate(_myDTB, ZIE, KF, String.Empty, Today.ToSunDate, _data)

            End Using
        End Sub

        ''' <summary>
        ''' DataPortal_Insert already calls an insert-or-update procedure, so an update is the same
        ''' call.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        End Sub

        ''' <summary>
        ''' Same result as KeyDuplicated: each call runs a database count through the data portal
        ''' and ignores the cache.
        ''' </summary>
        Public Shared Function Exists() As Boolean

            Return KeyDuplicated()

        End Function

        Public Shared Function KeyDuplicated() As Boolean

            ' Runs ExistsCommand through the data portal, possibly on a server, and reads the flag
            ' it filled in.
            With DataPortal.Execute(Of ExistsCommand)(New ExistsCommand)
                Return .Exists
            End With

        End Function

#End Region

        ''' <summary>
        ''' CSLA command that counts the current entity's ZIE rows; it is serializable so it can
        ''' travel to the server and carry its result back.
        ''' </summary>
        <Serializable()> _
        Private Class ExistsCommand
            Inherits CommandBase

            ''' <summary>
            ''' An instance field that hides the outer shared _DTB inside this class, so the query
            ''' uses the code captured when the command was created on the caller's side.
            ''' </summary>
            Public _DTB As String = String.Empty

            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Private mExists As Boolean

            Public Sub New()
                _DTB = velvatixContext.CurrentBECode()
            End Sub

            Protected Overrides Sub DataPortal_Execute()
                Using CM = ContextManager(Of REF_DATADataContext).GetDataContext
                    ' Unlike the fetch, this filter leaves out KEY_FIELDS, so any ZIE row for the
                    ' entity counts, whatever key it was stored under.
                    Dim iQuery = From _row In CM.DataContext.velvatix_RFMSCs _
                                Where _row.VELVATIX_DB = _DTB _
                                AndAlso _row.VELVATIX_TB = ZIE
                    ' Uses Count > 0, so one matching row or several both report True.
                    mExists = iQuery.Count > 0

                End Using

            End Sub

        End Class

#End Region

#End Region

        Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
            Return Me
        End Function

        ''' <summary>
        ''' The id is ignored; generic callers always receive the cached record for the current
        ''' entity.
        ''' </summary>
        Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' A one-element array: Amend is the only command advertised to generic callers.
        ''' </summary>
        Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Dim commands(0) As String
            commands(0) = "Amend"
            Return commands
        End Function

        Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(ICEX).ToString
        End Function

        Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return GetType(ICEX).ToString.Leaf
        End Function

        Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return Nothing
        End Function
    End Class

End Namespace
